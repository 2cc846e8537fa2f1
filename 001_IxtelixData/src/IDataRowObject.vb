' Declares the contract for one editable record object backed by a DataRow. It extends
' IEditableObject, so data binding can begin, end or cancel edits on it. It exposes the record's
' change and error state, its owning collection and data set, and Save, Cancel and Delete. Saving
' and cancelling are each bracketed by a Before event with a cancellable argument type and an
' After event with a plain one.
Imports System.ComponentModel
Imports Ixtelix.Core

#Region "IDataRowObject interface"
Public Interface IDataRowObject
    Inherits IEditableObject

#Region "properties"
    ReadOnly Property HasChanges As Boolean

    ReadOnly Property IsNew As Boolean
    ReadOnly Property HasErrors As Boolean
    ReadOnly Property [Error] As String

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    ReadOnly Property IsDisposed As Boolean
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    ReadOnly Property DataSet As BaseDataSet

    <EditorBrowsable(EditorBrowsableState.Never)>
    ReadOnly Property DataRow As DataRow
    <EditorBrowsable(EditorBrowsableState.Never)>
    ReadOnly Property SourceColumnInfo As SourceColumnInfo
    <EditorBrowsable(EditorBrowsableState.Never)>
    ReadOnly Property MyCollection As IDataTableObject

    <EditorBrowsable(EditorBrowsableState.Never)>
    ReadOnly Property BulkImport As Boolean
#End Region

#Region "methodes"
    ''' <summary>
    ''' The flag defaults to False, so callers must pass True to enable the ref collection updater
    ''' on this save.
    ''' </summary>
    Function Save(Optional enableRefCollectionUpdater As Boolean = False) As Boolean
    Overloads Sub Cancel()
    Overloads Function Delete() As Boolean

    Function GetRelErrorMsgs() As ErrorMsgDictionary
#End Region

#Region "Events"
    Event HasChangesChanged As HasChangesEventHandler
    Event RelCollectionChanged As RelCollectionChangedEventHandler

    Event BeforeSaving As SavingCancelEventHandler
    Event AfterSaving As SavingEventHandler
    Event BeforeCancelling As SavingCancelEventHandler
    Event AfterCancelling As SavingEventHandler
#End Region

End Interface
#End Region
