' Declares the collection side of the model: a table object that holds row objects over a
' DataTable. It offers add, remove, find, save, cancel, requery, refresh, load, delete-all and
' bulk-import operations. Events announce change state, saving and cancelling, reloads and
' refreshes. The non-generic interface hands out IDataRowObject. The generic interface below
' mirrors the same members typed as T.
Imports System.ComponentModel
Imports Ixtelix.Core

#Region "IDataTableObject Interface"
Public Interface IDataTableObject
    Inherits Collections.IEnumerable

#Region "Properties"
    Default ReadOnly Property Item(index As Integer) As IDataRowObject
    ReadOnly Property Count As Integer
    ReadOnly Property HasChanges As Boolean
    ReadOnly Property HasErrors As Boolean
    ReadOnly Property FirstError As String

    ReadOnly Property ItemType As Type

    ReadOnly Property BulkImport As Boolean
    ''' <summary>
    ''' This is the only property here with a setter, so callers can switch change notifications on
    ''' or off at run time.
    ''' </summary>
    Property RaiseChangeEvents As Boolean

    '<EditorBrowsable> :=> IntelliSense Settings
    <EditorBrowsable(EditorBrowsableState.Advanced)> ReadOnly Property IsDisposed As Boolean
    <EditorBrowsable(EditorBrowsableState.Advanced)> ReadOnly Property DataSet As BaseDataSet
    <EditorBrowsable(EditorBrowsableState.Never)> ReadOnly Property DataTable As DataTable
    <EditorBrowsable(EditorBrowsableState.Never)> ReadOnly Property SourceTableInfo As SourceTableInfo
#End Region

#Region "Methodes"
    Function AddNew() As IDataRowObject
    Function Remove(item As IDataRowObject) As Boolean

    ''' <summary>
    ''' Save takes the same optional updater flag as the row-level Save, also defaulting to False.
    ''' </summary>
    Function Save(Optional enableRefCollectionUpdater As Boolean = False) As Boolean
    Sub Cancel()
    Sub Requery()
    ''' <summary>
    ''' CanRequery takes an optional saveData flag that defaults to False and returns whether a
    ''' requery is possible.
    ''' </summary>
    Function CanRequery(Optional saveData As Boolean = False) As Boolean
    ''' <summary>
    ''' Update dataTable with data of reloaded Data from database
    ''' </summary>
    Sub Refresh()

    ''' <summary>
    ''' The lookup is keyed by a property name string and an untyped value, so the match is chosen
    ''' at run time rather than by compile-time type.
    ''' </summary>
    Function FindItem(propertyName As String, value As Object) As IDataRowObject

    Function GetRelErrorMsgs() As ErrorMsgDictionary

    Function DeleteAll() As Boolean

#End Region

#Region "LoadData"
    Shadows Sub LoadData()
#End Region

#Region "BulkImport"
    ''' <summary>
    ''' BeginBulkImport and EndBulkImport are declared as a pair next to the read-only BulkImport
    ''' property. EndBulkImport reports success as a Boolean and takes an optional noCallRequery
    ''' flag defaulting to False.
    ''' </summary>
    Sub BeginBulkImport()
    Function EndBulkImport(Optional noCallRequery As Boolean = False) As Boolean
#End Region

#Region "Events"
    Event HasChangesChanged As HasChangesEventHandler

    Event BeforeSaving As SavingCancelEventHandler
    Event AfterSaving As SavingEventHandler
    Event BeforeCancelling As SavingCancelEventHandler
    Event AfterCancelling As SavingEventHandler

    ''' <summary>
    ''' Reload and refresh notifications use the standard EventHandler, unlike the saving and
    ''' cancelling events, which carry their own argument types.
    ''' </summary>
    Event DataReloaded As EventHandler
    Event DataRefreshed As EventHandler
#End Region

End Interface
#End Region

''' <summary>
''' This interface inherits only IEnumerable(Of T), not the non-generic IDataTableObject. A class
''' must implement both interfaces to be usable through either one. Item, AddNew, FindItem and
''' Remove are typed as T here.
''' </summary>
Public Interface IDataTableObject(Of T As IDataRowObject)
    Inherits Collections.Generic.IEnumerable(Of T)

#Region "Properties"

    Default ReadOnly Property Item(index As Integer) As T
    ReadOnly Property Count As Integer
    ReadOnly Property HasChanges As Boolean
    ReadOnly Property HasErrors As Boolean
    ReadOnly Property FirstError As String

    ReadOnly Property ItemType As Type

    ReadOnly Property BulkImport As Boolean
    Property RaiseChangeEvents As Boolean

    '<EditorBrowsable> :=> IntelliSense Settings
    <EditorBrowsable(EditorBrowsableState.Advanced)> ReadOnly Property IsDisposed As Boolean
    <EditorBrowsable(EditorBrowsableState.Advanced)> ReadOnly Property DataSet As BaseDataSet
    <EditorBrowsable(EditorBrowsableState.Never)> ReadOnly Property DataTable As DataTable
    <EditorBrowsable(EditorBrowsableState.Never)> ReadOnly Property SourceTableInfo As SourceTableInfo

#End Region

#Region "Methodes"
    Shadows Function AddNew() As T
    Function Remove(item As T) As Boolean

    Overloads Function Save(Optional enableRefCollectionUpdater As Boolean = False) As Boolean
    Overloads Sub Cancel()
    Overloads Sub Requery()
    Overloads Function CanRequery(Optional saveData As Boolean = False) As Boolean

    ''' <summary>
    ''' Update dataTable with data of reloaded Data from database
    ''' </summary>
    Shadows Sub Refresh()

    Shadows Function FindItem(propertyName As String, value As Object) As T

    Function GetRelErrorMsgs() As ErrorMsgDictionary

    Function DeleteAll() As Boolean

#End Region

#Region "LoadData"
    Shadows Sub LoadData()
#End Region

#Region "BulkImport"

    Sub BeginBulkImport()
    Function EndBulkImport(Optional noCallRequery As Boolean = False) As Boolean
#End Region

#Region "Events"
    ''' <summary>
    ''' Every event is redeclared with the same delegate types as the non-generic interface.
    ''' </summary>
    Shadows Event HasChangesChanged As HasChangesEventHandler

    Shadows Event BeforeSaving As SavingCancelEventHandler
    Shadows Event AfterSaving As SavingEventHandler
    Shadows Event BeforeCancelling As SavingCancelEventHandler
    Shadows Event AfterCancelling As SavingEventHandler

    Shadows Event DataReloaded As EventHandler
    Shadows Event DataRefreshed As EventHandler
#End Region

End Interface
