''' <summary>
''' Argumente von AfterSaving und AfterCancelling: ob seit dem letzten Speichern Zeilen
''' hinzugefügt oder entfernt wurden.
''' </summary>
Public Class SavingEventArgs
    Inherits EventArgs

    Private ReadOnly _hasItemAddedOrRemoved As Boolean

    Public Sub New(ByVal hasItemAddedOrRemoved As Boolean)
        _hasItemAddedOrRemoved = hasItemAddedOrRemoved
    End Sub

    Public ReadOnly Property HasItemAddedOrRemoved As Boolean
        Get
            Return _hasItemAddedOrRemoved
        End Get
    End Property

End Class

''' <summary>
''' Argumente von BeforeSaving und BeforeCancelling; Cancel = True bricht den Vorgang ab.
''' </summary>
Public Class SavingCancelEventArgs
    Inherits SavingEventArgs

    Public Sub New(ByVal hasItemAddedOrRemoved As Boolean)
        MyBase.New(hasItemAddedOrRemoved)
    End Sub

    Public Property Cancel As Boolean

End Class

''' <summary>
''' Argumente der DataHelper-Ereignisse: welche Liste (InstanceId) welche Tabelle geleert oder
''' geladen hat.
''' </summary>
Public Class DataHelperEventArgs
    Inherits EventArgs

    Public Sub New(ByVal instanceId As Guid, ByVal dataTableName As String, ByVal sqlTableName As String, ByVal dataTable As DataTable)
        Me.InstanceId = instanceId
        Me.DataTableName = dataTableName
        Me.SqlTableName = sqlTableName
        Me.DataTable = dataTable
    End Sub

    Public ReadOnly Property InstanceId As Guid
    Public ReadOnly Property DataTableName As String
    Public ReadOnly Property SqlTableName As String
    Public ReadOnly Property DataTable As DataTable

End Class

''' <summary>
''' Argumente von AddMe und RemoveMe: die Zeile, die ihrer Liste hinzugefügt bzw. aus ihr
''' entfernt werden will.
''' </summary>
Public Class AddRemoveMeEventArgs
    Inherits EventArgs

    Public Sub New(ByVal row As DataRowObject)
        Me.Row = row
    End Sub

    Public ReadOnly Property Row As DataRowObject

End Class
