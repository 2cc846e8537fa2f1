' Declares a Friend-only contract for a collection that can be told to refresh or requery when a
' referenced table changes. It exposes the collection's table names, an instance Guid, a source
' list of the same type, and the AfterSaving and AfterCancelling events.
#Region "IRefCollectionUpdater interface"
Friend Interface IRefCollectionUpdater

    ReadOnly Property DBTableName As String
    ReadOnly Property DataTableName As String
    ReadOnly Property InstanceId As Guid
    ReadOnly Property FilteringOnServer As Boolean
    ReadOnly Property IsListInstance As Boolean
    ReadOnly Property SourceList As IRefCollectionUpdater
    ReadOnly Property DataTable As DataTable
    ReadOnly Property BulkImport As Boolean
    Property PropertyName As String

    Function CheckHasChanges() As Boolean

    Sub CallRefresh(propertyName As String, Optional ByVal raiseChangeEvent As Boolean = True)
    Sub CallRequery(propertyName As String, Optional ByVal raiseChangeEvent As Boolean = True,
                    Optional force As Boolean = False)

    Event AfterSaving As SavingEventHandler

    Event AfterCancelling As SavingEventHandler
End Interface
#End Region
