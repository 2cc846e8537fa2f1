' Presents one database table, held as a DataTable inside the data set supplied by the derived
' type, as a bindable list of DataRowObject items. On the read side, FillList asks the data set to
' fill the table and FillOriginalList wraps each row in a new item; ApplyFilter and ApplySort then
' build the visible list from OriginalList. On the write side, InsertItem and RemoveItem track
' membership, and the AddMe and RemoveChild events move item rows into and out of the table. Save
' and Cancel then write or discard the changes, with SaveCore storing the table before each item's
' reference data. A list instance built by InitList has no table of its own; it borrows its source
' list's table and identity and forwards saving, cancelling, requerying and change flags to that
' source. Reentrancy flags make nested FillList, ApplyFilter, ApplySort, Requery, Refresh and
' LoadData calls return at once.
Imports System.Xml.Serialization
Imports Ixtelix.Core
Imports System.ComponentModel
Imports System.Resources
Imports System.Text
Imports Ixtelix.DataAdapter
Imports System.Data.SqlClient
Imports System.Windows

''' <summary>
''' T needs a parameterless constructor because FillOriginalList creates one item per table row
''' through Activator.CreateInstance(Of T); the derived class must supply DataSet and Connection.
''' </summary>
<Serializable()>
Public MustInherit Class DataTableObject(Of T As {New, DataRowObject})
  Inherits CustomBindingList(Of T)
  Implements IBindingListView, IDisposable, INotifyHasChanges, IDataTableObject(Of T), IDataTableObject, IAutoNumber, IRefCollectionUpdater
  Implements ICollectionViewFactory

  ''' <summary>
  ''' Every table lookup, fill, store, delete and SQL statement goes through this data set; FillList
  ''' throws when it is Nothing.
  ''' </summary>
  Protected MustOverride ReadOnly Property DataSet As BaseDataSet Implements IDataTableObject(Of T).DataSet, IDataTableObject.DataSet

  ''' <summary>
  ''' Only the runtime type of Connection is inspected: a SqlConnection keeps bulk-imported rows in
  ''' the cloned bulk table and ends with SqlBulkCopy, while any other connection defers new rows to
  ''' ImportToDataTable.
  ''' </summary>
  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](True)>
  Protected MustOverride ReadOnly Property Connection As Object

#Region "Instance factory members"

  ''' <summary>
  ''' A fresh Guid per instance is passed to TableNameStore, FillTable and TryRemoveTable and
  ''' compared in the DataHelper handlers to ignore events carrying the same id; InitList overwrites
  ''' it with the source list's id, so a list instance shares its source's identity.
  ''' </summary>
  Private _InstanceId As Guid = Guid.NewGuid
  Private ReadOnly Property InstanceId As Guid Implements IRefCollectionUpdater.InstanceId
    Get
      Return _InstanceId
    End Get
  End Property

#End Region

#Region "Constructors"

  ''' <summary>
  ''' Does nothing by itself; no table is attached and nothing is filled until Init or InitList
  ''' runs.
  ''' </summary>
  Protected Sub New()
  End Sub

  ''' <summary>
  ''' Table-backed instance: Init loads metadata, subscribes to the DataHelper and, unless
  ''' noLoadData is True, fills the list at once.
  ''' </summary>
  Protected Sub New(ByVal dbArgs() As Object, ByVal filterExpression As String, ByVal sort As String, ByVal noLoadData As Boolean, ByVal forceRequery As Boolean)
    Init(dbArgs, filterExpression, sort, noLoadData, forceRequery)
  End Sub

  ''' <summary>
  ''' List instance whose content is recomputed by getList each time the source list raises
  ''' DataReloaded or DataRefreshed.
  ''' </summary>
  Protected Sub New(ByVal getList As Func(Of IEnumerable(Of T)), ByVal sort As String, ByVal sourceList As DataTableObject(Of T))
    InitList(getList, sort, sourceList)
  End Sub

  ''' <summary>
  ''' List instance over a fixed subset of sourceList; without a getList delegate UpdateListInstance
  ''' does nothing, so reloads of the source do not change this list.
  ''' </summary>
  Protected Sub New(ByVal filteredList As IEnumerable(Of T), ByVal sort As String, ByVal sourceList As DataTableObject(Of T))
    InitList(filteredList, sort, sourceList)
  End Sub

  ''' <summary>
  ''' List instance with no source list: the DataTable property returns Nothing for it and
  ''' CanRequery refuses Requery.
  ''' </summary>
  <Obsolete()>
  Protected Sub New(ByVal list As IEnumerable(Of T), ByVal sort As String)
    InitList(list, sort)
  End Sub

#End Region

#Region "     Properties"

  Public ReadOnly Property ItemType() As Type Implements IDataTableObject(Of T).ItemType, IDataTableObject.ItemType
    Get
      Return GetType(T)
    End Get
  End Property

  ''' <summary>
  ''' Each metadata property calls InitMetaData first, so the first read of any of them loads all
  ''' five values from the derived type in one go.
  ''' </summary>
  Dim _DefaultSort As String

  Public ReadOnly Property DefaultSort As String
    Get
      InitMetaData()
      Return _DefaultSort
    End Get
  End Property

  Dim _DBTableName As String
  Protected ReadOnly Property DBTableName As String Implements IRefCollectionUpdater.DBTableName
    Get
      InitMetaData()
      Return _DBTableName
    End Get
  End Property

  Dim _tableName As String
  ''' <summary>
  ''' Die TableName wird dazu benutzt, um ein Scehma für die Tabelle im DataSet zu erstellen.
  ''' </summary>
  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](True)>
  Protected ReadOnly Property TableName As String
    Get
      InitMetaData()
      Return _tableName
    End Get
  End Property

  Private _confilctOption As ConflictOption
  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](True)>
  Protected ReadOnly Property ConflictOption() As ConflictOption
    Get
      InitMetaData()
      Return _confilctOption
    End Get
  End Property

  Dim _filteringOnServer As Boolean
  Public ReadOnly Property FilteringOnServer() As Boolean Implements IRefCollectionUpdater.FilteringOnServer
    Get
      InitMetaData()
      Return _filteringOnServer
    End Get
  End Property

  ''' <summary>
  ''' Key of this instance's table inside the data set, produced by TableNameStore from the instance
  ''' id, TableName, the db args and the server-filter flag; TableName instead names the schema used
  ''' by CreateTableFromSchema.
  ''' </summary>
  Dim _dataTableName As String

  <NonSerialized()>
  Dim _dataTable As DataTable
  ''' <summary>
  ''' Verwalten der Daten
  ''' DataTable.Name = TableName
  ''' </summary>
  Protected ReadOnly Property DataTable() As DataTable Implements IDataTableObject(Of T).DataTable, IDataTableObject.DataTable
    Get
      ' Resolution order: a list instance always uses its source's table (Nothing without a
      ' source); a table instance returns the bulk clone while a bulk import over a SqlConnection
      ' runs, so InsertItem and AddDataRowToTable then write into the clone, and otherwise returns
      ' its own table.
      If IsListInstance Then
        If _sourceList Is Nothing Then
          Return Nothing
        Else
          Return _sourceList.DataTable
        End If
      Else
        If CallBulkDataTable Then
          Return _bulkDataTable
        Else
          Return _dataTable
        End If
      End If
    End Get
  End Property

  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](True)>
  <EditorBrowsable(EditorBrowsableState.Never)>
  Public ReadOnly Property HasPrimaryKey As Boolean
    Get
      ' Save throws when a table exists but this is False, so a table without a primary key can be
      ' read but never stored.
      If DataTable Is Nothing Then
        Return False
      Else
        If DataTable.PrimaryKey.Length > 0 Then
          Return True
        Else
          Return False
        End If
      End If
    End Get
  End Property

  ''' <summary>
  ''' Cached flag that latches True and is cleared only by SetNoHasChanges. CanRequery, the
  ''' DataHelper handlers and the IRefCollectionUpdater members reset the field to False first when
  ''' they need a freshly computed answer.
  ''' </summary>
  Private _hasChanges As Boolean = False
  Public ReadOnly Property HasChanges As Boolean Implements IDataTableObject(Of T).HasChanges, IDataTableObject.HasChanges, INotifyHasChanges.HasChanges
    Get
      ' A cached True is returned without re-checking; otherwise GetHasChanges scans the table,
      ' new items and deletions, and a positive result is latched through SetHasChanges, which
      ' raises HasChangesChanged and also marks the source list.
      If _hasChanges Then Return _hasChanges

      If GetHasChanges() Then
        SetHasChanges()
        Return _hasChanges
      End If

      Return _hasChanges
    End Get
  End Property

  ''' <summary>
  ''' Set by InsertItem and RemoveItem, handed to the saving and cancelling event args, and cleared
  ''' after Save or Cancel, so handlers can tell a change in membership from a mere change of
  ''' values.
  ''' </summary>
  Dim _hasItemAddedOrRemoved As Boolean = False

  Private _HasDeletedItems As Boolean
  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](True)>
  Private ReadOnly Property HasDeletedItems As Boolean
    Get
      ' Latches True once any item waits in _deletedItems and is cleared only by FillList; Save
      ' reads it before storing, and FillList forces a reload while it is set.
      If _HasDeletedItems = False AndAlso _deletedItems.Count > 0 Then
        _HasDeletedItems = True
      End If

      Return _HasDeletedItems
    End Get
  End Property

  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](True)>
  Private ReadOnly Property DataTableName As String Implements IRefCollectionUpdater.DataTableName
    Get
      ' Lazily creates the name through InitDataTable, which also attaches an existing table or
      ' creates one from the schema.
      If String.IsNullOrWhiteSpace(_dataTableName) Then
        InitDataTable(_currentDBArgs)
      End If
      Return _dataTableName
    End Get
  End Property

  ''' <summary>
  ''' True for every instance built through an InitList overload; such lists hold items but never a
  ''' DataTable of their own.
  ''' </summary>
  Private _isListInstance As Boolean = False
  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](True)>
  Protected ReadOnly Property IsListInstance As Boolean
    Get
      Return _isListInstance
    End Get
  End Property

  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](True)>
  Protected ReadOnly Property ResourceManager As ResourceManager
    Get
      Return SRHelper.GetRm(Me.GetType)
    End Get
  End Property

  ''' <summary>
  ''' Message of the last failed ValidateValue; each call resets it to an empty string first.
  ''' </summary>
  Private _validateError As String = ""
  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](True)>
  <EditorBrowsable(EditorBrowsableState.Never)>
  Public ReadOnly Property ValidateError As String
    Get
      Return _validateError
    End Get
  End Property

  <NonSerialized()>
  Private _sourceTableInfo As SourceTableInfo
  Public ReadOnly Property SourceTableInfo As SourceTableInfo Implements IDataTableObject(Of T).SourceTableInfo, IDataTableObject.SourceTableInfo
    Get
      ' Built once and cached: the Fill SQL for the current args and initial filter is generated,
      ' its WHERE part is extracted and wrapped together with the table. The field is set only
      ' here, so later changes to the args or the initial filter do not rebuild it.
      If _sourceTableInfo Is Nothing Then
        If Not isDataTableInit Then
          InitDataTable(_currentDBArgs)
        End If
        Dim sqlString As String = DataSet.GetSqlStatment(DataTable, TableName, SqlStringTypes.Fill, _currentDBArgs, _initFilterExpression)
        Dim sqlWhere As String = SqlWhereAnalyzer.SqlGetWhereStatement(sqlString)
        _sourceTableInfo = New SourceTableInfo(DataTable, sqlWhere)
      End If
      Return _sourceTableInfo
    End Get
  End Property

  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](True)>
  <EditorBrowsable(EditorBrowsableState.Never)>
  Friend ReadOnly Property DataHelper As DataHelper
    Get
      Return _DataHelper
    End Get
  End Property
  ''' <summary>
  ''' Taken from the data set by InitDataHelper; its cleared and loaded events keep this list in
  ''' step with other lists that share the same named table.
  ''' </summary>
  <NonSerialized()>
  Private _DataHelper As DataHelper
  Public ReadOnly Property IsDisposed As Boolean Implements IDataTableObject(Of T).IsDisposed, IDataTableObject.IsDisposed
    Get
      Return disposedValue
    End Get
  End Property

#End Region

#Region "     Methods"

  Public ReadOnly Property HasErrors As Boolean Implements IDataTableObject(Of T).HasErrors, IDataTableObject.HasErrors
    Get
      ' An empty list has no errors; otherwise it is True when at least one item reports
      ' HasErrors.
      If Me.Count <= 0 Then Return False
      Dim items = From itm In Me
                  Where itm.HasErrors = True
      If items.Count > 0 Then Return True
      Return False
    End Get
  End Property

  Public ReadOnly Property FirstError As String Implements IDataTableObject(Of T).FirstError, IDataTableObject.FirstError
    Get
      ' Returns the Error text of the first item in list order that has errors, or an empty string
      ' when none does.
      If Me.Count <= 0 Then Return ""
      Dim itm = (From itm1 In Me
                 Where itm1.HasErrors = True).FirstOrDefault
      If Not itm Is Nothing Then
        Return itm.Error
      Else
        Return ""
      End If
    End Get
  End Property

  Function GetRelErrorMsgs() As ErrorMsgDictionary Implements IDataTableObject(Of T).GetRelErrorMsgs, IDataTableObject.GetRelErrorMsgs
    ' Merges the related-object error messages of every item into one dictionary; an empty list
    ' yields an empty dictionary.
    Dim retVal As New ErrorMsgDictionary
    If Me.Count = 0 Then Return retVal

    For Each itm As T In Me
      retVal.AddRange(itm.GetRelErrorMsgs)
    Next

    Return retVal
  End Function

  Public Shadows Sub Add(ByVal item As T)
    ' Shadows the base Add to reject Nothing and duplicates; during a bulk import Exists always
    ' returns False, so duplicates are not caught then.
    If item Is Nothing Then
      Throw New ArgumentException("Objekt muss instanziert sein!", "item")
    End If

    If Exists(item) Then
      Throw New ArgumentException("Das Objekt """ & item.ToString & """ wurde der Liste bereits hinzugefügt!", "item")
    End If

    MyBase.Add(item)
  End Sub

#Region "Save & Cancel"

  Public Function Save(Optional ByVal enableRefCollectionUpdater As Boolean = False) As Boolean Implements IDataTableObject(Of T).Save, IDataTableObject.Save
    ' With nothing to save, any running bulk import is still ended, with noCallRequery True so no
    ' requery follows, and the call reports success.
    If HasChanges = False Then
      EndBulkImport(True)
      Return True
    End If

    ' A list instance with a source hands the whole save to the source list and raises its own
    ' BeforeSaving and AfterSaving around it.
    If IsListInstance AndAlso Not _sourceList Is Nothing Then
      Return SaveSrcList(enableRefCollectionUpdater)
    End If

    ' Events switched off by BeginBulkImport are turned back on, so the BeforeSaving handlers
    ' below actually run.
    If BulkImport AndAlso RaiseChangeEvents = False Then
      RaiseChangeEvents = True
    End If

    If BulkImport AndAlso Me.RaiseListChangedEvents = False Then
      Me.RaiseListChangedEvents = True
    End If

    ' BeforeSaving handlers can veto the save; while RaiseChangeEvents is False the event is not
    ' raised, so no veto is possible then.
    Dim savingEA As New SavingCancelEventArgs(_hasItemAddedOrRemoved)
    OnBeforeSavingCore(savingEA)
    If savingEA.Cancel Then Return False

    ' A Nothing table skips this check; any real table must have a primary key before it can be
    ' stored.
    If Not DataTable Is Nothing AndAlso HasPrimaryKey = False Then
      Throw New InvalidOperationException(
        String.Format("Für die Tabelle ""{0}"" wurde kein Primärschlüssel definiert. Daten können nicht gespeichert werden.",
                      DataTable.TableName))
    End If

    Dim retVal As Boolean
    ' Read before storing because SaveCore empties _deletedItems and its Refresh can reset the
    ' latch, yet the id counter must still be re-initialised after deletions.
    Dim hadDeletedItems As Boolean = HasDeletedItems
    ' During a bulk import the pending rows are written by EndBulkImport; otherwise SaveCore ends
    ' the edits of editing and new items and stores the table.
    If _bulkImport Then
      retVal = EndBulkImport(False)
    Else
      retVal = SaveCore(False, True)
    End If

    ' For a list instance whose membership changed, the saved membership becomes the new baseline
    ' that Cancel restores.
    If retVal AndAlso IsListInstance AndAlso _origInstanceList.Count <> OriginalList.Count Then
      _origInstanceList.Clear()
      _origInstanceList.AddRange(OriginalList)
    End If

    ' After deletions the cached last id is dropped and the current maximum read again, so new ids
    ' continue from what remains in the table.
    If hadDeletedItems Then
      InitId(True)
    End If

    ' AfterSaving is raised with the caller's enableRefCollectionUpdater applied to
    ' RefCollectionUpdater only while the event runs.
    OnAfterSavingCore(enableRefCollectionUpdater)
    _hasItemAddedOrRemoved = False

    Return retVal
  End Function

  Public Sub Cancel() Implements IDataTableObject(Of T).Cancel, IDataTableObject.Cancel
    ' A list instance with a source cancels through its source; CancelSrcList returns True when it
    ' has handled the call, including when the source has nothing to cancel.
    If CancelSrcList() Then Exit Sub

    If HasChanges = False Then
      EndBulkImport(True)
      Exit Sub
    End If

    Dim savingEA As New SavingCancelEventArgs(_hasItemAddedOrRemoved)
    OnBeforeCancellingCore(savingEA)
    If savingEA.Cancel Then Exit Sub

    Dim rowItem As T
    ' Runs from the end and re-checks Count at each step, so the loop tolerates items leaving the
    ' list while reference data and flags are reset.
    For i As Integer = Count - 1 To 0 Step -1
      If Count > i Then
        rowItem = Me(i)
        If Not rowItem Is Nothing Then
          ' Any failure to undo dependent data throws before the table is reset, leaving the list
          ' in its changed state.
          If rowItem.UpdateReferenceDataCore(UpdateAction.Cancel, True) = False Then
            Throw New InvalidOperationException("Aktualisieren von abhängigen Daten fehlgeschlagen.")
          End If
          rowItem.RelObjectsSetNoHasChanges(True)
          rowItem.SetNoHasChanges()
        End If
      End If
    Next

    ' The query is lazy, so each ElementAtOrDefault re-evaluates it against the current list;
    ' walking from the end keeps the indices valid when a cancelled item leaves the list.
    Dim qryEdit As IEnumerable(Of T) = From item In Me
                                       Where item.Editing Or item.IsNew
    If Not qryEdit Is Nothing AndAlso qryEdit.Count > 0 Then
      For i As Integer = qryEdit.Count - 1 To 0 Step -1
        Dim editItem As T = qryEdit.ElementAtOrDefault(i)
        If Not editItem Is Nothing Then
          editItem.CancelEdit()
        End If
      Next
    End If

    ' The data set is asked to reset the table named DataTableName before pending deletions are
    ' forgotten and the items are rebuilt from the table.
    DataSet.Reset(DataTableName)

    If Not _deletedItems Is Nothing Then
      _deletedItems.Clear()
    End If

    ' A list instance whose membership changed is restored to the snapshot taken at creation or at
    ' the last save.
    If IsListInstance AndAlso _origInstanceList.Count <> OriginalList.Count Then
      Clear()
      AddRange(_origInstanceList)
    End If

    ' Items that still report changed properties are reset one by one, again through a lazy query
    ' read from the end.
    Dim qryChanged As IEnumerable(Of T) = From item In Me
                                          Where item.HasChangedPrps
    If Not qryChanged Is Nothing AndAlso qryChanged.Count > 0 Then
      For i As Integer = qryChanged.Count - 1 To 0 Step -1
        Dim changedItem As T = qryChanged.ElementAtOrDefault(i)
        If Not changedItem Is Nothing Then
          changedItem.ResetProperties()
        End If
      Next
    End If

    ' The flag is cleared before the refill; FillList with reload False reuses the loaded rows,
    ' and with noLoadDataOnInit True it rebuilds the items without calling FillTable.
    SetNoHasChanges()
    FillList(False, noLoadDataOnInit)
    InitId(True)
    OnAfterCancellingCore()
    _hasItemAddedOrRemoved = False
  End Sub

  ''' <summary>
  ''' Überprüft ob ein Objekt in der Liste besteht.
  ''' </summary>
  ''' <param name="item">Das Objekt welches überprüft werden soll.</param>
  Public Overridable Overloads Function Exists(ByVal item As T) As Boolean
    ' A bulk import skips the linear scan, so adding many rows stays cheap; equality is
    ' Object.Equals, so an Equals override in T decides what counts as a duplicate.
    If _bulkImport Then Return False
    If item Is Nothing Then Return False

    Dim listItems = From list In Me
                    Where Object.Equals(item, list)
                    Select list

    If listItems.Count > 0 Then
      Return True
    Else
      Return False
    End If
  End Function

  Dim isRequeryInProgress As Boolean
  Public Overloads Sub Requery() Implements IDataTableObject(Of T).Requery, IDataTableObject.Requery
    Requery(False)
  End Sub

  Public Overloads Sub Requery(ByVal saveData As Boolean)
    ' Reentrancy guard: a Requery triggered by an event raised during this one returns at once.
    If isRequeryInProgress Then Exit Sub

    isRequeryInProgress = True

    Try

      ' With throwException True every refusal becomes an InvalidOperationException; CanRequery
      ' also ends pending edits first.
      If CanRequery(saveData, True) = False Then Exit Sub

      ' A list instance requeries its source and then recomputes its own content from getList.
      If IsListInstance Then
        If Not _sourceList Is Nothing Then
          _sourceList.Requery(saveData)
          UpdateListInstance()
        End If
      Else
        ' Unsaved changes reach this point only when saveData is True, because CanRequery throws
        ' otherwise; they are saved before the refill replaces the items.
        If HasChanges Then
          If saveData = True Then
            Save()
          End If
        End If

        ' Fills with reload True, unlike Refresh, which passes noLoadData True and never calls
        ' FillTable.
        FillList(True, False)
      End If
    Finally
      isRequeryInProgress = False
    End Try
  End Sub

  Public Overloads Function CanRequery(Optional ByVal saveData As Boolean = False) As Boolean Implements IDataTableObject(Of T).CanRequery, IDataTableObject.CanRequery
    Return CanRequery(saveData, False)
  End Function

  Private Overloads Function CanRequery(ByVal saveData As Boolean, ByVal throwException As Boolean) As Boolean
    ' In-progress edits are committed first so that they count as changes in the check below.
    CallEndEdit()

    ' A requery is refused during a bulk import; EndBulkImport therefore only requeries after
    ' CleanUpBulkImport has cleared the flag.
    If BulkImport Then
      If throwException Then Throw New InvalidOperationException("Während eines Bulk-Imports kann Requery nicht aufgerufen werden.")
      Return False
    End If

    If IsListInstance AndAlso _sourceList Is Nothing Then
      If throwException Then Throw New InvalidOperationException("Ein Requery auf eine Auflistung die mithilfe des Constructor ""New(ByVal list As IEnumerable(Of T))"" erstellt wurde ist nicht erlaubt.")
      Return False
    End If

    ' The cached flag is cleared so HasChanges is recomputed from the table, new items and
    ' deletions instead of trusting a stale True.
    _hasChanges = False
    If HasChanges Then
      If saveData = False Then
        If throwException Then Throw New InvalidOperationException("Sie können Requery nur aufrufen, wenn Sie ausstehende Änderungen in die Datenbank gespeichert haben.")
        Return False
      End If
    End If

    Return True
  End Function

  Dim isRefreshInProgress As Boolean
  Public Sub Refresh() Implements IDataTableObject(Of T).Refresh, IDataTableObject.Refresh
    ' Reentrancy guard; a Refresh started from an event raised by this one returns at once.
    If isRefreshInProgress Then Exit Sub

    isRefreshInProgress = True

    Try
      ' Open edits are committed so their rows are in the table before the items are rebuilt from
      ' it.
      CallEndEdit()

      ' noLoadData True means FillTable is not called and reloadOriginalList becomes True, so for
      ' a table instance the items are always rebuilt from the rows already held, then filter and
      ' sort are reapplied.
      FillList(False, True)

      OnDataRefreshed()
    Finally
      isRefreshInProgress = False
    End Try
  End Sub

  Public Sub ResetRelObjects(Optional ByVal raiseChangedEvent As Boolean = True)
    If Me.Count > 0 Then
      ' Runs from the end and re-checks the bound, tolerating items that leave the list during the
      ' loop.
      For i As Integer = Me.Count - 1 To 0 Step -1
        If i < Me.Count Then
          Me(i).ResetRelObjects(raiseChangedEvent)
        End If
      Next
    End If
  End Sub

  Public Function ValidateValue(ByVal fieldName As String, ByVal value As Object, ByVal throwException As Boolean) As Boolean
    ' The table is attached or created so its column schema can be checked even before any data
    ' was loaded.
    If DataTable Is Nothing Then InitDataTable(_currentDBArgs)
    _validateError = ""
    ' An unknown field name yields Nothing from Columns.Item and the value passes validation.
    Dim dc As DataColumn = DataTable.Columns.Item(fieldName)

    If dc Is Nothing = False Then
      ' Only string columns are checked, and only against MaxLength; -1 means no limit and is
      ' skipped by the >= 0 test. Example: MaxLength 10 and a 12-character value fail, with 10 and
      ' 12 in the message; Nothing and DBNull always pass.
      If dc.DataType Is GetType(String) Then
        If value Is Nothing = False _
          AndAlso value Is DBNull.Value = False Then
          If dc.MaxLength >= 0 AndAlso value.ToString.Length > dc.MaxLength Then
            _validateError = String.Format("Der übergebene Wert ist grösser als für die Spalte ""{0}""" _
                                           & " erlaubt ist.MaxLength: {1} / ValueLength: {2}", fieldName,
                                           dc.MaxLength, value.ToString.Length)

            If throwException Then
              Throw New ArgumentException(_validateError, "value")
            End If

            Return False
          End If
        End If
      End If
    End If

    Return True
  End Function

#Region "Core"

  Private Function SaveCore(ByVal withoutPrepareForPerformance As Boolean, ByVal includeIsNew As Boolean) As Boolean
    Dim retVal As Boolean = False

    Try
      ' includeIsNew False is used after a bulk import, where new items were already written and
      ' only editing items still need EndEdit.
      Dim qry As IEnumerable(Of T)
      If includeIsNew Then
        qry = From itm In Me
              Where itm.Editing OrElse itm.IsNew
      Else
        qry = From itm In Me
              Where itm.Editing
      End If

      For Each item As T In qry
        item.EndEdit()
      Next

      ' For each pending deletion the dependent data is deleted and its references updated before
      ' the table is stored; any failure throws and the table is left unstored. The item's
      ' subscriptions are dropped as well.
      If Not _deletedItems Is Nothing Then
        For Each item As T In _deletedItems
          retVal = item.DeleteReferenceDataCore
          If retVal = False Then
            Throw New InvalidOperationException("Löschen von abhängigen Daten fehlgeschlagen.")
          End If
          retVal = item.UpdateReferenceDataCore(UpdateAction.Delete, True)
          If retVal = False Then
            Throw New InvalidOperationException("Aktualisieren von abhängigen Daten fehlgeschlagen.")
          End If
          WeakEventManager(Of T, AddRemoveMeEventArgs).RemoveHandler(item, "AddMe", AddressOf AddMe)
          WeakEventManager(Of T, AddRemoveMeEventArgs).RemoveHandler(item, "RemoveMe", AddressOf RemoveChild)
          HasChangesEventManager.RemoveHandler(item, AddressOf ItemHasChangesChanged)
        Next
      End If

      ' Writes this instance's table through the data set with the configured conflict option;
      ' withoutPrepareForPerformance is passed through unchanged.
      retVal = DataSet.StoreTable(TableName, DataTableName, ConflictOption, withoutPrepareForPerformance)

      ' After a successful store every item, in list order, saves and updates its reference data
      ' and has its change flags and changed-property list cleared; any failure throws.
      If retVal = True Then
        SetNoHasChanges()
        Dim cnt As Integer = Me.Count - 1
        For i As Integer = 0 To cnt
          Dim item As T = Me.Item(i)
          retVal = item.SaveReferenceDataCore
          If retVal = False Then
            Throw New InvalidOperationException("Speichern von abhängigen Daten fehlgeschlagen.")
          End If
          retVal = item.UpdateReferenceDataCore(UpdateAction.Save, True)
          If retVal = False Then
            Throw New InvalidOperationException("Aktualisieren von abhängigen Daten fehlgeschlagen.")
          End If
          item.RelObjectsSetNoHasChanges(True)
          item.SetNoHasChanges()
          item.ClearChangedPropertyList()
        Next
      End If

      ' Rows of deleted items are then deleted through the data set and removed from the local
      ' table without refreshing a source list per row; a single UpdateSourceList follows after
      ' AcceptChanges.
      If Not _deletedItems Is Nothing AndAlso _deletedItems.Count > 0 Then

        For Each item As T In _deletedItems
          If DataSet.DeleteRow(item.DataRow) = False Then
            Throw New InvalidOperationException( _
                String.Format("Zeile konnte nicht aus der Datenbanktabelle ""{0}"" gelöscht werden.", _
                                 DataTable.ExtendedProperties.GetSource(0)))
          End If

          RemoveDataRowFromTable(item.DataRow, True)
        Next

        _deletedItems.Clear()

        If Not DataTable Is Nothing Then
          DataTable.AcceptChanges()
        End If

        SetNoHasChanges()
        UpdateSourceList()
      End If

      'Refresh muss am Schluss aufgerufen werden, sonst kann der falsche DataHelper_DataTableLoaded
      ' Event ausgelöst werden.

      If Not DataTable Is Nothing AndAlso DataTable.HasAutoId Then
        ' When the table reports HasAutoId, the items are rebuilt from the stored rows; the
        ' DataHelper notice above explains why this comes last.
        Refresh()
      End If

      SetNoHasChanges()
    Catch ex As Exception
      Throw
    End Try

    Return retVal
  End Function

  Private Function ImportToDataTable() As Boolean
    Dim retVal As Boolean

    ' The bulk clone needs the table schema, so an uninitialised table fails at once.
    If DataTable Is Nothing Then Throw New InvalidOperationException("Die DataTable wurde noch nicht initialisiert!")

    Try
      DataSet.PrepareRowItems(DataTable)

      ' Only items still marked IsNew are imported; ToList fixes that set before the loop changes
      ' each item's state.
      Dim bulkImportRows As List(Of T) = (From itm As T In Me
                                          Where itm.IsNew = True).ToList

      If bulkImportRows.Count > 0 Then
        'Id muss wieder neuinitialisiert werden.
        'Werden erst beim schreiben in die DB erstellt.
        InitId(False)

        ' Reuses the clone made by BeginBulkImport or creates one; MinimumCapacity 200 matches the
        ' flush size used below.
        If _bulkDataTable Is Nothing Then
          _bulkDataTable = DataTable.Clone
          _bulkDataTable.MinimumCapacity = 200
          _bulkDataTable.BeginLoadData()
        End If

        For Each item As T In bulkImportRows
          ' The id is assigned and the edit ended before the values are copied; LoadDataRow adds a
          ' new row to the clone, not the item's own row.
          CreateId(item.DataRow)

          item.BulkEndEdit()

          _bulkDataTable.LoadDataRow(item.DataRow.ItemArray, False)

          'In LoadDataRow werden beim Aufruf von BeginLoad die Daten mit acceptchanges akzeptiert, 
          'deshalb kann der Status der Zeile False sein!
          item.DataRow.AcceptChanges()

          item.SetNoHasChanges()

          ' Flushes every 200 rows: 450 new items give stores after rows 200 and 400, and the last
          ' 50 are stored after the loop. A failed store returns False, and the Finally still
          ' cleans up.
          If _bulkDataTable.Rows.Count = 200 Then

            _bulkDataTable.EndLoadData()

            If DataSet.StoreTable(TableName, _bulkDataTable, ConflictOption, True) Then
              _bulkDataTable.Rows.Clear()
            Else
              Return False
            End If

            _bulkDataTable.BeginLoadData()
          End If
        Next

        ' The final block is stored even when it is empty, as with exactly 400 items.
        _bulkDataTable.EndLoadData()

        If DataSet.StoreTable(TableName, _bulkDataTable, ConflictOption, True) = True Then
          retVal = True
        Else
          Return False
        End If
      End If

      ' SaveCore then handles editing items, deletions and the main table; new items are excluded
      ' because they were already stored.
      retVal = SaveCore(False, False)

      If retVal = True Then
        SetNoHasChanges()
      Else
        Return retVal
      End If

    Finally
      ' Bulk mode always ends and the clone is disposed, whether the import succeeded, failed or
      ' threw.
      CleanUpBulkImport()
    End Try

    Return retVal
  End Function

  Private Sub CallEndEdit()
    ' Commits every item still being edited; ToList snapshots them so EndEdit changing an item's
    ' state cannot disturb the enumeration.
    If Count = 0 Then Exit Sub
    Dim qryEdit = (From itm In Me
                   Where itm.Editing).ToList
    If qryEdit.Count = 0 Then Exit Sub
    For Each item As T In qryEdit
      item.EndEdit()
    Next
  End Sub

  Private Overloads Function SaveSrcList(ByVal enableRefCollectionUpdater As Boolean) As Boolean
    If IsListInstance Then
      If Not _sourceList Is Nothing Then
        ' Returns False on a veto or when the source save fails; AfterSaving is raised in the
        ' Finally, so it fires even when the source save fails or throws.
        Dim savingEA As New SavingCancelEventArgs(_hasItemAddedOrRemoved)
        OnBeforeSavingCore(savingEA)
        If savingEA.Cancel Then Return False

        Try
          If _sourceList.Save(enableRefCollectionUpdater) = True Then
            SetNoHasChanges()
            Return True
          Else
            Return False
          End If
        Finally
          OnAfterSavingCore(enableRefCollectionUpdater)
        End Try
      End If
    End If

    Return False
  End Function

  Private Overloads Function CancelSrcList() As Boolean
    If IsListInstance Then
      If Not _sourceList Is Nothing Then
        ' True tells Cancel that nothing more is needed: the source either had no changes or was
        ' cancelled. False is returned when this is not a list instance with a source, and also
        ' when BeforeCancelling vetoes.
        If _sourceList.HasChanges = False Then
          Return True
        End If

        Dim savingEA As New SavingCancelEventArgs(_hasItemAddedOrRemoved)
        OnBeforeCancellingCore(savingEA)
        If savingEA.Cancel Then Return False

        Try
          _sourceList.Cancel()
          SetNoHasChanges()
        Finally
          OnAfterCancellingCore()
        End Try

        Return True
      End If
    End If

    Return False
  End Function

#End Region

#Region "Core"

#Region "BulkImport"

#Region "Bulk-Properties"

  Private _bulkImport As Boolean
  ReadOnly Property BulkImport As Boolean Implements IDataTableObject(Of T).BulkImport, IDataTableObject.BulkImport, IRefCollectionUpdater.BulkImport
    Get
      Return _bulkImport
    End Get
  End Property

  <NonSerialized()>
  Private _bulkDataTable As DataTable

  Private ReadOnly Property IsAddingRowsToDataTableAllowed() As Boolean
    Get
      ' Outside a bulk import rows always go into the table; during one only a SqlConnection lets
      ' them in, because the table then is the bulk clone.
      If BulkImport = False Then
        Return True
      Else
        If TypeOf Connection Is SqlConnection Then
          Return True
        Else
          Return False
        End If
      End If
    End Get
  End Property

  Private ReadOnly Property CallBulkDataTable() As Boolean
    Get
      ' Selects the bulk clone as the DataTable only for SqlConnection imports; other connections
      ' keep the regular table and collect new rows later in ImportToDataTable.
      If BulkImport = True _
        AndAlso TypeOf Connection Is SqlConnection Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Arguments given to Init and reused for every table name, fill, SQL statement and id lookup;
  ''' list instances copy them from their source.
  ''' </summary>
  Private _currentDBArgs() As Object
#End Region

  Public Sub BeginBulkImport() Implements IDataTableObject(Of T).BeginBulkImport, IDataTableObject.BeginBulkImport
    ' List instances cannot bulk import.
    If IsListInstance Then Throw New InvalidOperationException("Bulk-Import für eine Auflistung die mithilfe des Constructor ""New(ByVal list As IEnumerable(Of T))"" erstellt wurde ist nicht erlaubt.")

    ' The table must exist before it can be cloned into the bulk buffer.
    InitDataTable(_currentDBArgs)

    'Id muss wieder neuinitialisiert werden.
    'Werden erst beim schreiben in die DB erstellt.
    InitId(False)

    If _bulkDataTable Is Nothing Then
      _bulkDataTable = DataTable.Clone
      _bulkDataTable.MinimumCapacity = 200
      _bulkDataTable.BeginLoadData()
    End If

    ' The flag is set only after the clone exists, because DataTable returns the clone as soon as
    ' it is True.
    _bulkImport = True

    ' Change and list-changed events stay off until CleanUpBulkImport or Save turns them back on,
    ' so adding many items raises no per-item notifications.
    RaiseChangeEvents = False
    Me.RaiseListChangedEvents = False
  End Sub

  Public Function EndBulkImport(Optional ByVal noCallRequery As Boolean = False) As Boolean Implements IDataTableObject(Of T).EndBulkImport, IDataTableObject.EndBulkImport

    ' Outside bulk mode there is nothing to finish and the call reports success.
    If BulkImport = False Then
      Return True
    Else
      If TypeOf Connection Is SqlConnection Then

        Try

          ' Ends the load mode started by BeginBulkImport before the buffered rows are read.
          _bulkDataTable.EndLoadData()

          If _bulkDataTable.Rows.Count > 0 Then

            CallEndEdit()

            DataSet.PrepareRowItems(DataTable)

            ' A separate connection built from the data set's connection string is opened for
            ' SqlBulkCopy; DataTable still resolves to the bulk clone here because cleanup only
            ' runs in the Finally.
            Using con As New SqlClient.SqlConnection(DataSet.ConnectionString)
              con.Open()

              Using bc As New SqlClient.SqlBulkCopy(con)

                ' Column mapping and destination table are derived from the table; the destination
                ' is the first item of GetSourceItems.
                SqlAdapter.CreateMapping(bc, DataTable)

                bc.DestinationTableName = DataTable.GetSourceItems()(0)

                bc.WriteToServer(DataTable)
              End Using

              con.Close()
            End Using

          Else

            ' An empty buffer needs neither a write nor a requery.
            noCallRequery = True

          End If

          SetNoHasChanges()

          Return True

        Finally

          ' Cleanup runs before the Requery because CanRequery throws while BulkImport is True;
          ' the Requery then reloads the imported rows from the database.
          CleanUpBulkImport()

          If noCallRequery = False Then
            'Refresh oder raiselistevents kann als alternative dienen, da BindingList von VB.net vor Kurzem geändert wurden
            Requery()
          End If
        End Try

      Else
        ' Other connections store the pending new items in 200-row blocks through
        ' ImportToDataTable.
        Return ImportToDataTable()
      End If

    End If

  End Function

  Private Sub CleanUpBulkImport()
    ' Clearing the flag first makes DataTable fall back to the regular table; then both event
    ' switches are restored and the clone is disposed.
    _bulkImport = False
    RaiseChangeEvents = True

    Me.RaiseListChangedEvents = True

    If Not _bulkDataTable Is Nothing Then
      _bulkDataTable.Clear()
      _bulkDataTable.Dispose()
      _bulkDataTable = Nothing
    End If
  End Sub
#End Region

  Protected Overridable Function DeleteRows(args() As Object, ByVal requeryAfterDelete As Boolean) As Integer
    Try
      Dim retVal As Integer
      ' Deletes rows in the database by args through the data set and returns the count it
      ' reports.
      retVal = DataSet.DeleteRows(TableName, args)

      ' The local table is cleared and the list requeried; that Requery throws when unsaved
      ' changes exist.
      If requeryAfterDelete = True Then
        If Not DataTable Is Nothing Then
          DataTable.Clear()
        End If

        Requery()
      End If

      Return retVal
    Catch ex As Exception
      Throw
    End Try

  End Function

  Public Function DeleteAll() As Boolean Implements IDataTableObject(Of T).DeleteAll, IDataTableObject.DeleteAll
    ' An empty list deletes nothing and touches no database.
    If Count = 0 Then Return True

    ' Pending changes are discarded first so they neither block the delete nor get written later.
    If HasChanges Then
      Cancel()
    End If

    ' Every item updates its references for deletion before any SQL runs; the first failure
    ' returns False with nothing deleted.
    For Each item As T In Me
      If item.UpdateReferenceDataCore(UpdateAction.Delete, True) = False Then Return False
    Next

    ' An existing transaction on the data set is joined; only when none existed does this method
    ' begin, commit and roll back its own.
    Dim tr = DataSet.Transaction
    Try
      If tr Is Nothing Then DataSet.BeginTransaction()

      Dim cnt = Count

      If cnt = 0 Then
        If tr Is Nothing Then DataSet.CommitTransaction()
        Return True
      End If

      ' One DELETE built from the fill query's WHERE clause removes the rows this list was loaded
      ' with; timeout 60.
      Dim sqlStmt = GetDeleteSqlStmt()

      Dim retVal = DataSet.ExecuteNonQuery(sqlStmt, 60)

      ' A result of 0 is accepted; any other count must equal the number of listed items. With 5
      ' items and 7 deleted rows the own transaction is rolled back and an exception thrown.
      If retVal <> 0 AndAlso cnt <> retVal Then
        If tr Is Nothing Then DataSet.RollbackTransaction()
        Throw New InvalidOperationException( _
              String.Format("Es wurde nicht die korrekte Anzahl zeilen gelöscht, vorgang wurde abgebrochen!" _
              & " Gelöscht: {0}, Zu Löschen: {1}", retVal, cnt))
      End If

      If tr Is Nothing Then DataSet.CommitTransaction()

      ' When the local table holds exactly the deleted rows, clearing it and the list locally is
      ' enough; otherwise the list is requeried.
      If DataTable.Rows.Count = cnt Then
        DataTable.Clear()
        MyBase.Clear()
      Else
        Requery()
      End If

      Return True
    Catch ex As Exception
      If tr Is Nothing Then DataSet.RollbackTransaction()
      Throw
    End Try
  End Function

  Friend Function GetDeleteSqlStmt() As String
    ' Produces DELETE followed by the source table name and the WHERE part of the Fill SQL for the
    ' current args and initial filter, the same source SourceTableInfo uses.
    Dim sqlWhere As String = SqlWhereAnalyzer.SqlGetWhereStatement(DataSet.GetSqlStatment(DataTable, TableName, SqlStringTypes.Fill, _currentDBArgs, _initFilterExpression))

    Dim sb As New StringBuilder
    sb.Append("DELETE ")
    sb.Append(SourceTableInfo.TableName)
    sb.Append(" WHERE ")
    sb.Append(sqlWhere)

    Return sb.ToString
  End Function

  Private isInitMetaData As Boolean
  Private Sub InitMetaData()
    ' Runs once per instance; it also seeds _initSortString with the default sort, so Init can
    ' override it with an explicit sort afterwards.
    If Not isInitMetaData Then
      _DefaultSort = Me.GetType.GetDefaultSort
      _DBTableName = Me.GetType.GetDBTableName
      _tableName = Me.GetType.GetDataTableName
      _confilctOption = Me.GetType.GetConflictOption
      _filteringOnServer = Me.GetType.GetFilteringOnServer

      _initSortString = _DefaultSort

      isInitMetaData = True
    End If
  End Sub

  ''' <summary>
  ''' dataLoaded records whether rows have been filled, and LoadData returns early when it is set;
  ''' noLoadDataOnInit keeps the constructor's noLoadData so LoadData stays a no-op and Cancel
  ''' refills without fetching.
  ''' </summary>
  Private dataLoaded As Boolean
  Private noLoadDataOnInit As Boolean

  Protected Overridable Overloads Sub Init(ByVal dbArgs() As Object, ByVal filterExpression As String, ByVal sort As String, ByVal noLoadData As Boolean, ByVal forceRequery As Boolean, Optional ByVal dataTableName As String = "", Optional ByVal filteringOnServer As Boolean = False)
    ' Same as the full overload with doNotFilterWhenInitializing False.
    Init(dbArgs, filterExpression, sort, noLoadData, forceRequery, dataTableName, filteringOnServer, False)
  End Sub

  Protected Overloads Sub Init(ByVal dbArgs() As Object, ByVal filterExpression As String, ByVal sort As String, ByVal noLoadData As Boolean, ByVal forceRequery As Boolean, ByVal tableName As String, ByVal filteringOnServer As Boolean, ByVal doNotFilterWhenInitializing As Boolean)

    InitMetaData()

    ' Metadata wins: the table name and server-filter flag from the parameters only apply when
    ' metadata left them empty or False.
    If String.IsNullOrWhiteSpace(_tableName) Then _tableName = tableName
    If _filteringOnServer = False Then _filteringOnServer = filteringOnServer

    ' The DataHelper subscriptions exist before any fill, so clears and loads of the same table by
    ' other lists are seen from the start.
    InitDataHelper()
    _currentDBArgs = dbArgs

    _initFilterExpression = IIf(filterExpression Is Nothing, "", filterExpression)

    If Not String.IsNullOrWhiteSpace(sort) Then
      _initSortString = sort
    End If

    ' With doNotFilterWhenInitializing True, the ApplyFilter calls made by FillList during
    ' construction return at once until the flag is cleared below.
    dataFilteringInProgress = doNotFilterWhenInitializing
    noLoadDataOnInit = noLoadData
    ' A list created without data counts as loaded.
    dataLoaded = noLoadData

    If noLoadData Then
      ' The table name ties the table to this instance id, the db args and the server-filter flag.
      _dataTableName = TableNameStore.CreateTableName(InstanceId, Me.TableName, _currentDBArgs, _filteringOnServer)
    Else
      _dataTableName = TableNameStore.CreateTableName(InstanceId, Me.TableName, _currentDBArgs, _filteringOnServer)
    End If

    ' Client-side filtering fills now, taking the reload decision for an existing table from
    ' TableReloadStateStore; server-side filtering loads only when forceRequery is True, otherwise
    ' the list stays empty until LoadData.
    If FilteringOnServer = False Then
      If noLoadDataOnInit Then
        FillList(False, noLoadData)
      Else
        Dim doReload As Boolean = TableReloadStateStore.GetTableReloadState(DataTableName, Nothing)
        FillList(doReload, noLoadData)
      End If
    Else
      If forceRequery Then
        noLoadDataOnInit = False
        dataLoaded = False
        LoadData()
      End If
    End If

    dataFilteringInProgress = False

    ' Primes the id counter after the fill, so the first new row receives the next id above the
    ' current maximum.
    InitId(False)
  End Sub

  Protected Overloads Sub InitList(ByVal getList As Func(Of IEnumerable(Of T)), ByVal sort As String, ByVal sourceList As DataTableObject(Of T))

    ' Both getList and sourceList are required; a Nothing sort becomes an empty string.
    If getList Is Nothing Then Throw New ArgumentNullException("getList")
    If sourceList Is Nothing Then Throw New ArgumentNullException("sourceList")
    If sort Is Nothing Then sort = ""

    ' The delegate is kept so UpdateListInstance can run it again; it is invoked once here for the
    ' initial content.
    _getList = getList
    Dim list As IEnumerable(Of T) = _getList.Invoke

    InitList(list, sort, sourceList)
  End Sub

  Protected Overloads Sub InitList(ByVal filteredList As IEnumerable(Of T), ByVal sort As String, ByVal sourceList As DataTableObject(Of T))

    If filteredList Is Nothing Then Throw New ArgumentNullException("filteredList")
    If sourceList Is Nothing Then Throw New ArgumentNullException("sourceList")
    If sort Is Nothing Then sort = ""

    InitDataHelper()

    _isListInstance = True

    _sourceList = sourceList

    ' Weak subscriptions do not keep this list alive through its source; either event runs getList
    ' again.
    WeakEventManager(Of IDataTableObject, EventArgs).AddHandler(_sourceList, "DataReloaded", AddressOf SourceList_UpdateList)
    WeakEventManager(Of IDataTableObject, EventArgs).AddHandler(_sourceList, "DataRefreshed", AddressOf SourceList_UpdateList)

    ' Identity, args, table name and filter and sort state are copied so this list resolves the
    ' same table names and filter strings as its source.
    _InstanceId = sourceList._InstanceId
    _currentDBArgs = sourceList._currentDBArgs
    _dataTableName = sourceList._dataTableName
    _initFilterExpression = sourceList._initFilterExpression
    _initSortString = sourceList._initSortString
    _filteringOnServer = sourceList.FilteringOnServer

    _filterExpression = sourceList._filterExpression
    _sortString = sourceList._sortString

    InitList(filteredList, sort)
  End Sub

  <NonSerialized()>
  Private _sourceList As DataTableObject(Of T)
  <NonSerialized()>
  Private _origInstanceList As List(Of T)
  <NonSerialized()>
  Private _getList As Func(Of IEnumerable(Of T))
  Protected Overloads Sub InitList(ByVal list As IEnumerable(Of T), ByVal sort As String)

    ' Nothing is rejected; an empty sequence yields an empty list instance.
    If list Is Nothing Then Throw New ArgumentNullException("list")

    _isListInstance = True
    ' A copy of the incoming items becomes the baseline that Cancel restores and Save compares
    ' against.
    _origInstanceList = New List(Of T)(list)

    If _origInstanceList.Count > 0 Then
      For Each item As T In _origInstanceList
        HasChangesEventManager.AddHandler(item, AddressOf ItemHasChangesChanged)
      Next
    End If

    AddRange(_origInstanceList)

    ' An empty sort falls back to DefaultSort, which also loads the metadata.
    If String.IsNullOrWhiteSpace(sort) Then
      _initSortString = DefaultSort
    Else
      _initSortString = sort
    End If
    ApplySort()

    InitId(False)
  End Sub

  Private Sub SourceList_UpdateList(ByVal sender As Object, ByVal e As EventArgs)
    If IsListInstance Then
      UpdateListInstance()
    End If
  End Sub

  Private Sub UpdateListInstance()
    ' Only list instances with a getList delegate rebuild: old subscriptions are removed, the
    ' delegate runs again, the list is refilled and filter and sort are reapplied.
    If Not _getList Is Nothing Then
      DisposeOrigInstanceList()
      _origInstanceList = _getList.Invoke.ToList

      If _origInstanceList.Count > 0 Then
        For Each item As T In _origInstanceList
          HasChangesEventManager.AddHandler(item, AddressOf ItemHasChangesChanged)
        Next
      End If

      Clear()
      AddRange(_origInstanceList)

      ApplyFilter()
    End If
  End Sub

  Private Sub DisposeOrigInstanceList()
    ' Unsubscribes from every baseline item, drops the baseline and marks the data as not loaded.
    If _origInstanceList Is Nothing = False Then
      For Each item As T In _origInstanceList
        HasChangesEventManager.RemoveHandler(item, AddressOf ItemHasChangesChanged)
      Next

      _origInstanceList.Clear()
      _origInstanceList = Nothing
      dataLoaded = False
    End If
  End Sub
#End Region

  Private isDtCleared As Boolean

  Friend Function LoadData(ByVal filterExpression As String, ByVal sort As String) As Boolean
    ' Stores the arguments as the new initial filter and sort, then forces server-side filtering
    ' for one fill so FillTable receives this filter, and restores the previous flag afterwards.
    _initFilterExpression = filterExpression
    _initSortString = sort
    Dim fos As Boolean = FilteringOnServer
    _filteringOnServer = True
    FillList(True, False)
    _filteringOnServer = fos
    Return dataLoaded
  End Function

  Private isLoadDataInProgress As Boolean
  Friend Sub LoadData() Implements IDataTableObject(Of T).LoadData, IDataTableObject.LoadData
    ' Reentrancy guard for LoadData.
    If isLoadDataInProgress Then Exit Sub

    isLoadDataInProgress = True

    Dim raCh As Boolean = Me.RaiseListChangedEvents
    Try
      ' Lists created with noLoadData never load here, and a loaded list is not loaded twice.
      If noLoadDataOnInit Then Exit Sub
      If dataLoaded = True Then Exit Sub

      ' Notifications are held back during the fill and replaced by one OnDataLoaded call and a
      ' single Reset.
      Me.RaiseListChangedEvents = False

      ' Server-side filtering fetches with reload True and the initial filter; otherwise the table
      ' is filled without a filter string.
      If FilteringOnServer Then
        FillList(True, False)
      Else
        FillList(False, False)
      End If

      If raCh Then
        Me.RaiseListChangedEvents = True
        OnDataLoaded()
        RaiseListEvents()
      End If
    Finally
      If raCh Then Me.RaiseListChangedEvents = True
      isLoadDataInProgress = False
    End Try
  End Sub

  Private isFillListInProgress As Boolean
  Private reloadOriginalList As Boolean
  Private Sub FillList(ByVal [reload] As Boolean, ByVal noLoadData As Boolean, Optional ByVal partialLoad As Boolean = False, Optional ByVal partialLoadFilter As String = Nothing)
    Dim partialFillOriginalList As Boolean

    ' Reentrancy guard; a nested FillList returns without filling, and the DataHelper handlers
    ' also skip their work while it is set.
    If isFillListInProgress Then
      Exit Sub
    Else
      isFillListInProgress = True
    End If

    Dim raCh As Boolean = Me.RaiseListChangedEvents
    Try

    If DataSet Is Nothing Then
      Throw New InvalidOperationException("Es wurde kein DataSet angegeben!")
    End If

    If TableName Is Nothing OrElse String.IsNullOrEmpty(TableName) Then
      Throw New InvalidOperationException("Es wurde kein Tabellen-Namen Definiert!")
    End If

    ' List-changed events stay off during the rebuild; one Reset is raised at the end if they were
    ' on before.
    Me.RaiseListChangedEvents = False

    ' Pending deletions force a reload.
    If HasDeletedItems Then [reload] = True

    ' List instances skip all table work and only reapply filter and sort over their own items.
    If Not IsListInstance Then
      InitDataTable(_currentDBArgs)
      ' With noLoadData the items are rebuilt from the current table without a fetch; otherwise
      ' the result of FillTable decides whether they are rebuilt and DataReloaded raised.
      reloadOriginalList = noLoadData

      If Not noLoadData Then
        DataTable.RemoveMaxIdExpression()
        ' Three fill modes: a partial load with its own filter from FindItem, a server-filtered
        ' fill with only the initial filter, or an unfiltered fill; each receives dataLoaded =
        ' False as the first-load state.
        If partialLoad AndAlso Not String.IsNullOrWhiteSpace(partialLoadFilter) Then
          reloadOriginalList = DataSet.FillTable(InstanceId, DataTableName, TableName, _currentDBArgs,
                                                 [reload], partialLoadFilter, dataLoaded = False, True)
        ElseIf FilteringOnServer Then
          reloadOriginalList = DataSet.FillTable(InstanceId, DataTableName, TableName, _currentDBArgs,
                                                 [reload], GetFilterString(True), dataLoaded = False, False)
        Else
          reloadOriginalList =
            DataSet.FillTable(InstanceId, DataTableName, TableName, _currentDBArgs, [reload], Nothing,
                              dataLoaded = False, False)
        End If

        ' The id counter is stale after a fill; newId -1 makes the next CreateId call InitId
        ' again.
        isInitId = False
        newId = -1
      End If

      If partialLoad Then
        partialFillOriginalList = True
      End If

      If reload = False Then
        partialFillOriginalList = True
      End If

      FillOriginalList(partialFillOriginalList)
    End If

    ' Set even for list instances, together with clearing the deletion latch.
    dataLoaded = True
    _HasDeletedItems = False

    ApplyFilter()

    If raCh Then
      Me.RaiseListChangedEvents = True
      ' DataReloaded is raised only for full fills where FillTable reported a reload or noLoadData
      ' rebuilt the items; list instances subscribed to it then run their getList again.
      If partialLoad = False AndAlso reloadOriginalList = True Then
        OnDataReloaded()
      End If
      RaiseListEvents()
    End If

    Finally
      If raCh Then Me.RaiseListChangedEvents = True
      isFillListInProgress = False
    End Try
  End Sub

  Private Sub RaiseListEvents()
    ' Forces notifications on and raises one Reset through SafeRaiseEvent, then the base
    ' collection reset; callers use it after silent bulk changes.
    Me.RaiseListChangedEvents = True
    RaiseEventHelper.SafeRaiseEvent(Sub()
                                      OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
                                    End Sub)
    MyBase.OnCollectionReset()
  End Sub

  Private Sub UpdateSourceList()
    ' A list instance that added or removed a row in the shared table makes its source rebuild its
    ' items through Refresh.
    If IsListInstance Then
      If Not _sourceList Is Nothing Then
        _sourceList.Refresh()
      End If
    End If
  End Sub

  Private Shared Function FindItemByDataRow(ByVal collection As IEnumerable(Of T), ByVal row As DataRow) As T
    ' Matches by row reference through Object.Equals and returns Nothing when no item wraps the
    ' row; the scan is linear, so ApplyFilter's loop costs rows times items.
    If collection Is Nothing Then Throw New ArgumentNullException("collection")
    If row Is Nothing Then Throw New ArgumentNullException("row")
    If collection.Count <= 0 Then Return Nothing

    Return (From itm In collection
            Where Object.Equals(itm.DataRow, row)).FirstOrDefault
  End Function

  Private Sub FillOriginalList(ByVal doNotItemDispose As Boolean)
    ' The rebuild is skipped when row and item counts already match and no reload was signalled:
    ' 10 rows and 10 items with reloadOriginalList False leave the existing items untouched.
    If DataTable.Rows.Count = OriginalList.Count _
      AndAlso reloadOriginalList = False Then Exit Sub

    Dim rowList As DataRowCollection
    Dim newItemList As New List(Of T)

    Dim nwItem As T

    Try

      ' Items still being added keep their place: their new row joins the table only at EndEdit
      ' (AddMe), so it is not among the rows read back here.
      Dim addingItems As List(Of T) = (From itm In Me Where itm.DataRow Is Nothing OrElse (itm.DataRow.RowState = DataRowState.Detached AndAlso itm.DataRow.HasVersion(DataRowVersion.Proposed))).ToList()

      ' Clearing runs through ClearItems, which drops the old items' subscriptions before fresh
      ' wrappers are made.
      Me.Clear()

      rowList = DataTable.Rows
      For Each row As DataRow In rowList
        ' A row whose item waits in _deletedItems stays in the table until Save deletes it; it is
        ' not brought back into the list (Refresh with pending deletes).
        If _deletedItems.Any(Function(itm) itm.DataRow Is row) Then Continue For
        'call DataRowObject
        nwItem = Activator.CreateInstance(Of T)

        ' Events stay off while the new item is bound to this list, the table and its row, so the
        ' setup raises no change notifications.
        nwItem.RaiseChangeEvents = False

        nwItem.SetMyCollection(Me)
        nwItem.SetDataTable(DataTable)
        nwItem.SetDataRow(row)
        nwItem.ResetFlags()

        WeakEventManager(Of T, AddRemoveMeEventArgs).AddHandler(nwItem, "AddMe", AddressOf AddMe)
        WeakEventManager(Of T, AddRemoveMeEventArgs).AddHandler(nwItem, "RemoveMe", AddressOf RemoveChild)
        HasChangesEventManager.AddHandler(nwItem, AddressOf ItemHasChangesChanged)

        newItemList.Add(nwItem)

        nwItem.RaiseChangeEvents = True
      Next
      For Each itm In addingItems
        WeakEventManager(Of T, AddRemoveMeEventArgs).AddHandler(itm, "AddMe", AddressOf AddMe)
        WeakEventManager(Of T, AddRemoveMeEventArgs).AddHandler(itm, "RemoveMe", AddressOf RemoveChild)
        HasChangesEventManager.AddHandler(itm, AddressOf ItemHasChangesChanged)
        newItemList.Add(itm)
      Next

      ' All wrappers enter the list in one AddRange, and FilledOriginalList is raised afterwards.
      MyBase.AddRange(newItemList)
      OnFilledOriginalList()
    Catch ex As OutOfMemoryException
      Throw
    Catch ex As Exception
      Throw
    Finally

      rowList = Nothing
      newItemList.Clear()
      newItemList = Nothing
    End Try
  End Sub

  Private isDataTableInit As Boolean = False

  Private Sub InitDataTable(ByVal dbArgs() As Object)
    If String.IsNullOrWhiteSpace(_dataTableName) Then
      _dataTableName = TableNameStore.CreateTableName(InstanceId, TableName, dbArgs, _filteringOnServer)
    End If

    ' An existing table of that name in the data set's DS is attached; otherwise one is created
    ' from the schema named by TableName under the instance name DataTableName.
    If DataSet.DS.Tables(DataTableName) Is Nothing Then
      isDataTableInit = False
    Else
      'anmerkung.bei ändern von data-source kann es vorkommen, das 
      'die tabel in der datenbank aktualiesiert wurde, somit wird auch das data-set aktualisiert
      'jedoch werden keine neuen spalte rein genommen. Wird auch si nicht aktualisiert, 
      'daher  kann keine Exeption ausgelöst werden.

      SetDataTable(DataSet.DS.Tables(DataTableName))
    End If

    If Not isDataTableInit Then
      SetDataTable(DataSet.CreateTableFromSchema(DataTableName, TableName))
    End If
  End Sub

  Private Sub SetDataTable(ByVal dataTable As DataTable)
    ' Ignored for list instances, whose table always comes from the source; Nothing marks the
    ' table as not initialised.
    If Not IsListInstance Then
      If dataTable Is Nothing Then
        _dataTable = dataTable
        isDataTableInit = False
      Else
        If Not Equals(_dataTable, dataTable) Then
          'Objekte nicht identisch oder eines ist nothing
          _dataTable = dataTable
        End If
        isDataTableInit = True
      End If
    End If
  End Sub

  Private Sub InitDataHelper()
    ' Subscribes only once, and only when a data set exists.
    If DataSet Is Nothing = False Then
      If _DataHelper Is Nothing Then
        _DataHelper = DataSet.DataHelper
        DataTableClearedEventManager.AddHandler(_DataHelper, AddressOf DataHelper_DataTableCleared)
        DataTableLoadedEventManager.AddHandler(_DataHelper, AddressOf DataHelper_DataTableLoaded)
      End If
    End If
  End Sub

  Private Sub DestroyDataHelper()
    If Not _DataHelper Is Nothing Then
      DataTableClearedEventManager.RemoveHandler(_DataHelper, AddressOf DataHelper_DataTableCleared)
      DataTableLoadedEventManager.RemoveHandler(_DataHelper, AddressOf DataHelper_DataTableLoaded)
      _DataHelper = Nothing
    End If
  End Sub

  Private Sub DataHelper_DataTableCleared(ByVal sender As Object, ByVal e As DataHelperEventArgs)
    ' Ignored during this list's own fill, and for events carrying this instance's id.
    If isFillListInProgress = True Then Exit Sub

    If InstanceId = e.InstanceId Then Exit Sub

    ' When the same named table is cleared and no unsaved changes remain, the items are dropped
    ' and isDtCleared remembered so that the matching Loaded event refills them.
    If e.DataTableName = DataTableName Then
      _hasChanges = False
      If HasChanges = False Then
        Me.Clear()
        dataLoaded = False

        isDtCleared = True
      End If
    End If
  End Sub

  Private Sub DataHelper_DataTableLoaded(ByVal sender As Object, ByVal e As DataHelperEventArgs)
    If isFillListInProgress = True Then Exit Sub

    If InstanceId = e.InstanceId Then Exit Sub

    If e.DataTableName = DataTableName Then
      _hasChanges = False
      ' Reacts only after a preceding clear. Client-filtered lists, or lists whose table object is
      ' the loaded one, rebuild items through Refresh; a server-filtered list over another table
      ' object requeries.
      If HasChanges = False AndAlso isDtCleared Then

        If FilteringOnServer = False OrElse e.DataTable Is DataTable Then
          Refresh()
        Else
          Requery()
        End If

        isDtCleared = False
      End If
    End If
  End Sub

  Protected Event FilledOriginalList As EventHandler
  Protected Overridable Sub OnFilledOriginalList()
    RaiseEvent FilledOriginalList(Me, EventArgs.Empty)
  End Sub

  Protected Overridable Sub OnDataLoaded()
  End Sub

  Public Event DataReloaded As EventHandler Implements IDataTableObject(Of T).DataReloaded, IDataTableObject.DataReloaded

  Protected Overridable Sub OnDataReloaded()
    ' Not raised while RaiseChangeEvents is False, for example during a bulk import.
    If RaiseChangeEvents = False Then Exit Sub

    RaiseEventHelper.SafeRaiseEvent(Sub()
                                      RaiseEvent DataReloaded(Me, EventArgs.Empty)
                                    End Sub)
  End Sub

  Public Event DataRefreshed As EventHandler Implements IDataTableObject(Of T).DataRefreshed, IDataTableObject.DataRefreshed

  Protected Overridable Sub OnDataRefreshed()
    If RaiseChangeEvents = False Then Exit Sub

    RaiseEventHelper.SafeRaiseEvent(Sub()
                                      RaiseEvent DataRefreshed(Me, EventArgs.Empty)
                                    End Sub)
  End Sub

#Region "Filtering"
  Public ReadOnly Property SupportsFiltering() As Boolean Implements IBindingListView.SupportsFiltering
    Get
      Return True
    End Get
  End Property

  Private _filterExpression As String = ""
  Public Property Filter() As String Implements IBindingListView.Filter
    Get
      Return _filterExpression
    End Get
    Set(ByVal value As String)
      ' Compared case-insensitively, so changing only the letter case does not filter again.
      If value Is Nothing Then value = ""
      If String.Equals(_filterExpression, value, StringComparison.OrdinalIgnoreCase) = False Then
        _filterExpression = value
        OnPropertyChanged("Filter")
        ApplyFilter()
      End If
    End Set
  End Property

  Public Sub RemoveFilter() Implements IBindingListView.RemoveFilter
    If Not String.IsNullOrWhiteSpace(Filter) Then
      Filter = ""
    End If
  End Sub

  Dim _initFilterExpression As String = ""
  Private Function GetFilterString(ByVal initFilterOnly As Boolean) As String
    ' Combines the initial and the user filter: "A=1" and "B=2" give "(A=1) AND (B=2)"; when both
    ' are equal ignoring spaces and case, only the initial filter is returned, and either one
    ' alone is returned as it stands.
    If initFilterOnly Then
      Return _initFilterExpression
    Else
      If String.IsNullOrWhiteSpace(_filterExpression) Then
        Return _initFilterExpression
      Else
        If String.IsNullOrWhiteSpace(_initFilterExpression) Then
          Return _filterExpression
        Else
          If String.Equals(_initFilterExpression.Replace(" ", ""), _filterExpression.Replace(" ", ""), StringComparison.OrdinalIgnoreCase) = True Then
            Return _initFilterExpression
          Else
            Return "(" & _initFilterExpression & ") AND (" & _filterExpression & ")"
          End If
        End If
      End If
    End If
  End Function

  Private dataFilteringInProgress As Boolean
  Protected Friend Sub ApplyFilter()
    ' Reentrancy guard, also preset by Init to skip filtering during construction.
    If dataFilteringInProgress = True Then Exit Sub
    dataFilteringInProgress = True

    Dim raCh As Boolean = Me.RaiseListChangedEvents
    Me.RaiseListChangedEvents = False

    Try

      Dim fs As String = GetFilterString(False)
      ' Without a table or a filter the visible list is reset to OriginalList, but only when the
      ' counts differ.
      If DataTable Is Nothing OrElse String.IsNullOrWhiteSpace(fs) Then
        If OriginalList.Count <> ListRef.Count Then
          ListRef.Clear()
          ListRef.AddRange(OriginalList)
        End If
      Else
        ' DataTable.Select evaluates the filter on the shared table, so the expression uses column
        ' names and DataColumn expression syntax; matched rows without an item here are skipped.
        Dim filteredRows() As DataRow = DataTable.Select(fs)
        ListRef.Clear()
        ' When the match count equals the item count all items are shown; otherwise matches are
        ' mapped back by row in Select order and removed from a working copy so none is added
        ' twice, e.g. 100 items with 3 matching rows show 3 items.
        If OriginalList.Count <> filteredRows.Length Then
          Dim ndx As Integer

          Dim unfilteredList As New List(Of T)
          unfilteredList.AddRange(OriginalList)
          For Each row As DataRow In filteredRows
            ndx = unfilteredList.IndexOf(FindItemByDataRow(unfilteredList, row))
            If ndx > -1 Then
              ListRef.Add(unfilteredList(ndx))
              unfilteredList.RemoveAt(ndx)
            End If
          Next
        Else
          ListRef.AddRange(OriginalList)
        End If

      End If

      ' Any sort is reapplied after filtering because the filtered list was rebuilt in row order.
      If Not String.IsNullOrWhiteSpace(_sortString) _
        OrElse Not String.IsNullOrWhiteSpace(_initSortString) Then
        ApplySort()
      End If

    Finally
      If raCh = True Then
        Me.RaiseListChangedEvents = True
        RaiseListEvents()
      End If
      dataFilteringInProgress = False
    End Try

  End Sub

#End Region

#Region "Sorting"

  <NonSerialized()>
  Private _sortDescriptions As ListSortDescriptionCollection
  Private _sortString As String = ""
  Private _initSortString As String = ""
  Public Overrides Property Sort As String
    Get
      ' An empty custom sort reports the base sort, which ApplySort sets for single-key sorts.
      If String.IsNullOrWhiteSpace(_sortString) Then
        Return MyBase.Sort
      Else
        Return _sortString
      End If
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = ""
      If String.Equals(_sortString, value, StringComparison.OrdinalIgnoreCase) = False Then
        _sortString = value
      End If
      ' ApplySort runs even when the value is unchanged.
      ApplySort()
    End Set
  End Property

  <NonSerialized()>
  Private itemPrps As PropertyDescriptorCollection
  Private Function GetListSortDescriptionCollection(ByVal sorts As String) As ListSortDescriptionCollection
    ' Parses text like "[Name] DESC, Id": the last word of each part picks the direction (ASC or
    ' DESC, otherwise ascending) and the first word without brackets names a property of T, found
    ' case-insensitively. The example gives Name descending, then Id ascending; an unknown
    ' property throws.
    If String.IsNullOrWhiteSpace(sorts) Then Return Nothing

    If itemPrps Is Nothing Then
      itemPrps = TypeDescriptor.GetProperties(GetType(T))
    End If
    Dim retVal(-1) As ListSortDescription
    Dim newSort As Integer = 0

    Dim prp As PropertyDescriptor
    Dim sortDirection As ListSortDirection
    Dim prpName As String
    Dim sortParts() As String
    For Each strSort As String In sorts.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
      sortDirection = ListSortDirection.Ascending
      prpName = ""
      sortParts = strSort.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

      If sortParts.Length > 1 Then
        If sortParts(sortParts.Length - 1).Equals("ASC", StringComparison.OrdinalIgnoreCase) Then
          sortDirection = ListSortDirection.Ascending
        End If

        If sortParts(sortParts.Length - 1).Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
          sortDirection = ListSortDirection.Descending
        End If

        prpName = sortParts(0).Trim().Replace("[", "").Replace("]", "")

      Else
        prpName = strSort.Trim().Replace("[", "").Replace("]", "")
      End If

      prp = itemPrps.Find(prpName, True)
      If prp Is Nothing Then
        Throw New ArgumentException("Die Eigenschaft """ & prpName & """ konnte in """ & GetType(T).Name & """ nicht gefunden werden.", "sorts")
      End If

      ReDim Preserve retVal(newSort)
      retVal(newSort) = New ListSortDescription(prp, sortDirection)
      newSort = newSort + 1
    Next

    Return New ListSortDescriptionCollection(retVal)
  End Function

  Protected Friend Overloads Sub ApplySort()
    ' A user sort takes precedence over the initial sort.
    If String.IsNullOrWhiteSpace(_sortString) Then
      ApplySort(GetListSortDescriptionCollection(_initSortString))
    Else
      ApplySort(GetListSortDescriptionCollection(_sortString))
    End If
  End Sub

  Private sortingInProgress As Boolean
  Private Overloads Sub ApplySort(ByVal sorts As ListSortDescriptionCollection) Implements System.ComponentModel.IBindingListView.ApplySort
    ' Reentrancy guard; a nested ApplySort started by ApplyFilter returns at once.
    If sortingInProgress Then Exit Sub
    sortingInProgress = True
    Dim raCh As Boolean = Me.RaiseListChangedEvents
    Me.RaiseListChangedEvents = False

    Try

      _sortDescriptions = sorts

      ' Nothing restores OriginalList order and reapplies the filter; the ApplySort call inside
      ' ApplyFilter is stopped by the guard.
      If _sortDescriptions Is Nothing Then
        ListRef.Clear()
        ListRef.AddRange(OriginalList)
        ApplyFilter()
        Exit Sub
      End If

      ' A single key is handed to the base list's Sort and Direction; _sortString is cleared, so
      ' the Sort getter returns the base value and later ApplySort() calls fall back to the
      ' initial sort.
      If _sortDescriptions.Count = 1 Then
        MyBase.Sort = _sortDescriptions(0).PropertyDescriptor.Name
        Direction = _sortDescriptions(0).SortDirection
        _sortString = ""

        Exit Sub
      End If

      ' Keys are compared in order with Comparer.Default; the first unequal key decides, negated
      ' for descending. With Name ascending and Id descending, (Bob,1) and (Bob,2) tie on Name, Id
      ' gives -1, times -1 makes 1, so Id 2 comes first.
      Dim compare As Comparison(Of T) = _
        Function(x As T, y As T) As Integer
          Dim result As Integer = 0

          For Each itemSort As ListSortDescription In sorts
            Dim prpDesc As PropertyDescriptor = itemSort.PropertyDescriptor
            Dim sortDir As Integer = If(itemSort.SortDirection = ListSortDirection.Ascending, 1, -1)
            result = Comparer.Default.Compare(prpDesc.GetValue(x), prpDesc.GetValue(y))
            If result <> 0 Then
              Return result * sortDir
            End If
          Next
          Return result
        End Function

      ' List.Sort is not stable, so items equal on every key can change their relative order.
      ListRef.Sort(compare)

    Finally
      If raCh = True Then
        Me.RaiseListChangedEvents = True
        RaiseListEvents()
      End If
      sortingInProgress = False
    End Try
  End Sub

  Protected Overrides ReadOnly Property IsSortedCore() As Boolean
    Get
      ' Sorted whenever SortDescriptions is not Nothing, including multi-key sorts unknown to the
      ' base class.
      If SortDescriptions Is Nothing Then
        Return False
      Else : Return True
      End If
    End Get
  End Property

  Public ReadOnly Property SortDescriptions() As ListSortDescriptionCollection Implements IBindingListView.SortDescriptions
    Get
      ' A single-key sort set through the base class is exposed as a one-element collection on
      ' first read.
      If MyBase.IsSortedCore AndAlso _sortDescriptions Is Nothing Then
        _sortDescriptions = New ListSortDescriptionCollection(New ListSortDescription() {New ListSortDescription(SortPropertyCore, SortDirectionCore)})
      End If

      Return _sortDescriptions
    End Get
  End Property

  Public ReadOnly Property SupportsAdvancedSorting() As Boolean Implements IBindingListView.SupportsAdvancedSorting
    Get
      Return True
    End Get
  End Property

#End Region

#Region "Events"

  Protected Overrides Sub ClearItems()
    ' Every item is unsubscribed before the base clear; unlike RemoveItem, clearing never queues
    ' items for deletion.
    If Count > 0 Then
      Dim itm As T
      For i = Count - 1 To 0 Step -1
        If i < Count Then
          itm = Items(i)
          WeakEventManager(Of T, AddRemoveMeEventArgs).RemoveHandler(itm, "AddMe", AddressOf AddMe)
          WeakEventManager(Of T, AddRemoveMeEventArgs).RemoveHandler(itm, "RemoveMe", AddressOf RemoveChild)
          HasChangesEventManager.RemoveHandler(itm, AddressOf ItemHasChangesChanged)
        End If
      Next
    End If

    MyBase.ClearItems()
  End Sub

  ''' <summary>
  ''' Hook for derived classes, called just before the item enters the base list.
  ''' </summary>
  Protected Overridable Sub InsertItemCore(ByVal index As Integer, ByVal item As T)
  End Sub

  Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)

    ' Nothing items are ignored entirely.
    If Not item Is Nothing Then
      WeakEventManager(Of T, AddRemoveMeEventArgs).AddHandler(item, "AddMe", AddressOf AddMe)
      WeakEventManager(Of T, AddRemoveMeEventArgs).AddHandler(item, "RemoveMe", AddressOf RemoveChild)
      HasChangesEventManager.AddHandler(item, AddressOf ItemHasChangesChanged)
      item.SetMyCollection(Me)

      ' The item is bound to the current table, which is the bulk clone during a SqlConnection
      ' bulk import.
      If DataTable Is Nothing Then InitDataTable(_currentDBArgs)
      item.SetDataTable(DataTable, False)

      ' Rows already in a table get id and key now; detached rows get them later in
      ' AddDataRowToTable when the item raises AddMe.
      If Not item.DataRow Is Nothing _
        AndAlso item.DataRow.RowState <> DataRowState.Detached Then
        CreateId(item.DataRow)
        CreateKey(item.DataRow)
      End If

      InsertItemCore(index, item)
      MyBase.InsertItem(index, item)

      If _hasItemAddedOrRemoved = False Then
        _hasItemAddedOrRemoved = True
      End If

      SetHasChanges()
    End If
  End Sub

  ''' <summary>
  ''' Items removed from the list whose rows must be deleted at the next Save; Save and Cancel empty
  ''' it, and FillOriginalList skips their rows.
  ''' </summary>
  <NonSerialized()>
  Private ReadOnly _deletedItems As New List(Of T)
  Protected Overrides Sub RemoveItem(ByVal index As Integer)

    Try
      Dim removingItem As T = Item(index)

      If Not removingItem Is Nothing Then

        WeakEventManager(Of T, AddRemoveMeEventArgs).RemoveHandler(removingItem, "AddMe", AddressOf AddMe)
        WeakEventManager(Of T, AddRemoveMeEventArgs).RemoveHandler(removingItem, "RemoveMe", AddressOf RemoveChild)
        HasChangesEventManager.RemoveHandler(removingItem, AddressOf ItemHasChangesChanged)

        ' Items without a row were never in the table and are simply dropped.
        If removingItem.DataRow Is Nothing = False Then
          _deletedItems.Add(removingItem)
        End If
      End If

      MyBase.RemoveItem(index)

      If _hasItemAddedOrRemoved = False Then
        _hasItemAddedOrRemoved = True
      End If

      SetHasChanges()
    Catch ex As Exception
      Throw
    End Try

  End Sub

  Protected Overridable Sub AddMe(ByVal sender As Object, ByVal e As AddRemoveMeEventArgs)
    ' Raised through the weak event when an item commits its new row: the index is read first, the
    ' row is initialised only where adding rows is allowed, added to the table, and EndNew
    ' finishes the pending AddNew at that index.
    If e.Row Is Nothing Then Throw New ArgumentNullException("child")
    Dim ListIndex = IndexOf(e.Row)
    If IsAddingRowsToDataTableAllowed = True Then
      e.Row.InitDataRow()
    End If
    AddDataRowToTable(e.Row.DataRow)
    EndNew(ListIndex)
  End Sub

  Protected Overridable Sub RemoveChild(ByVal sender As Object, ByVal e As AddRemoveMeEventArgs)
    ' Raised when an item withdraws: its row leaves the table and CancelNew discards the pending
    ' new item at its index.
    If e.Row Is Nothing Then Throw New InvalidOperationException("Objekt muss instanziert sein!")

    RemoveDataRowFromTable(e.Row.DataRow)
    Dim ListIndex = IndexOf(e.Row)
    CancelNew(ListIndex)
  End Sub

#End Region

#Region "HasChanges"

  Private Function GetHasChanges() As Boolean
    ' Changes exist when the table has row changes, any item is IsNew or deletions are pending;
    ' without a table only the last two count.
    If Not DataTable Is Nothing Then
      If DataTable.HasChanges Then Return True

      If (From itm In Me
          Where itm.IsNew = True).Count > 0 Then
        Return True
      End If

      If _deletedItems.Count > 0 Then Return True

    Else
      If (From itm In Me
          Where itm.IsNew = True).Count > 0 Then
        Return True
      End If

      If _deletedItems.Count > 0 Then Return True
    End If

    Return False
  End Function

  Private Sub ItemHasChangesChanged(ByVal sender As Object, ByVal e As HasChangesEventArgs)
    ' Forwards each item's change state to this list; a False only clears this list's flag when
    ' TrySetNoHasChanges allows it.
    If e.HasChanges = True Then
      SetHasChanges()
    Else
      TrySetNoHasChanges()
    End If
  End Sub

  Private Sub TrySetNoHasChanges()
    ' A list instance clears its flag as soon as any item reports no changes, without rescanning;
    ' a table instance clears only after GetHasChanges confirms nothing remains.
    If _hasChanges Then
      'Prüfen ob wirklich nichts mehr geändert wurde

      If IsListInstance = True Then
        SetNoHasChanges()
      Else
        If GetHasChanges() = False Then SetNoHasChanges()
      End If
    End If
  End Sub

  Private Sub SetNoHasChanges() Implements INotifyHasChanges.SetNoHasChanges
    ' HasChangesChanged is raised only on a real transition, but the call is always forwarded, so
    ' clearing a list instance also clears its source's flag.
    If _hasChanges = True Then
      _hasChanges = False
      OnHasChangesChangedCore(_hasChanges)
    End If

    If Not _sourceList Is Nothing Then
      CType(_sourceList, INotifyHasChanges).SetNoHasChanges()
    End If
  End Sub

  Private Sub SetHasChanges() Implements INotifyHasChanges.SetHasChanges
    ' Same pattern as SetNoHasChanges: raises only on a transition and always marks the source
    ' list.
    If Not _hasChanges Then
      _hasChanges = True
      OnHasChangesChangedCore(_hasChanges)
    End If

    If Not _sourceList Is Nothing Then
      CType(_sourceList, INotifyHasChanges).SetHasChanges()
    End If
  End Sub

#End Region

#Region "Add/Remove datarow from table"
  Private Sub AddDataRowToTable(ByVal dataRow As DataRow)
    If IsAddingRowsToDataTableAllowed = True _
        AndAlso Not dataRow Is Nothing Then

      ' Only detached rows are added; rows already in a table are left alone.
      If dataRow.RowState = DataRowState.Detached Then

        ' Key is made nullable while the row is added, because it is filled only afterwards by
        ' CreateKey, which makes it non-nullable again.
        If Not DataTable.Columns.Item("Key") Is Nothing Then
          DataTable.Columns.Item("Key").AllowDBNull = True
        End If

        ' The id is written while the row is detached, the key after it has joined the table.
        CreateId(dataRow)

        DataTable.Rows.Add(dataRow)

        CreateKey(dataRow)

        UpdateSourceList()
      End If
    End If
  End Sub

  Private Sub RemoveDataRowFromTable(ByVal dataRow As DataRow, Optional ByVal doNotUpdateSourceList As Boolean = False)
    ' Detached rows and rows not in this table are ignored; Rows.Remove takes the row out without
    ' leaving it marked Deleted, which is why SaveCore calls DataSet.DeleteRow before removing it.
    If Not dataRow Is Nothing Then
      If Not dataRow.RowState = DataRowState.Detached Then
        If DataTable.Rows.IndexOf(dataRow) > -1 Then
          DataTable.Rows.Remove(dataRow)

          If doNotUpdateSourceList = False Then
            UpdateSourceList()
          End If
        End If
      End If
    End If
  End Sub
#End Region

#Region "Create Key & Id"

#Region "IAutoNumber"

  Private Function GetNextId() As Integer Implements IAutoNumber.GetNextId
    ' -1 without a table; otherwise the next id comes from TableIdStore.
    If DataTable Is Nothing Then Return -1

    Return TableIdStore.GetNextId(DataSet, TableName, _currentDBArgs, DataTable)
  End Function

#End Region

#Region "Request new Id from the Server"

  Private newId As Integer = -1
  Dim isInitId As Boolean = False

  ''' <summary>
  ''' Beachte wenn eine DB-Spalte als Identity configuriert wird, so muss die DataHelper.DataTableLoaded
  ''' abgefangen werden, da in diesem Event RequeryList aufgerufen wird. Bei diesem Event wird ein Aufruf der Funktion IUpdateable.Update
  ''' erwartet danach erfolgt ein Update der Identity Spalte und davon abhängenden Spalten.!!
  ''' </summary>
  ''' <param name="dataRow"></param>
  Protected Overridable Sub CreateId(ByVal dataRow As DataRow)
    If DataTable Is Nothing Then Exit Sub
    If dataRow Is Nothing Then Exit Sub
    ' Deleted rows keep their values.
    If dataRow.RowState = DataRowState.Deleted Then Exit Sub

    dataRow.CreateNewGuid4PrimaryKey()

    ' For tables with a max-id column, only rows whose id is 0 or less get a new one: a last id of
    ' 41 gives 42, subject to ValidateNextId, which is written to the row and stored as the new
    ' last id.
    If DataTable.HasIdAndMaxId = True Then
      Dim idColInfo As MaxIdColInfo = DataTable.FindMaxIdCol

      If CInt(dataRow.Item(idColInfo.ColName)) <= 0 Then

        ' newId below 0, after construction or a fill, triggers InitId, which loads the current
        ' maximum once.
        If newId < 0 Then InitId()

        If isInitId Then

          newId = TableIdStore.GetLastId(DataTable)
          ' A last id of -1, as left after a reset, makes numbering start at 1.
          If newId < 0 Then newId = 0

          newId += 1

          newId = DataTable.ValidateNextId(newId)

          dataRow.Item(idColInfo.ColName) = newId

          TableIdStore.SetLastId(DataTable, newId)

        End If
      End If
    End If
  End Sub

  Private Sub InitId(Optional ByVal reInit As Boolean = False)
    If Not DataTable Is Nothing Then

      ' reInit forgets the cached last id, so the maximum is read again below.
      If reInit = True Then
        isInitId = False
        TableIdStore.SetLastId(DataTable, -1)
      End If

      ' Tables without a max-id column need no counter and count as initialised.
      If DataTable.HasIdAndMaxId = False Then
        isInitId = True
      End If

      If Not isInitId Then
        ' A temporary max-id expression is added for the TableIdStore lookup and removed right
        ' after it.
        DataTable.AddMaxIdExpression()
        Dim id As Integer = TableIdStore.GetMaxId(DataSet, TableName, _currentDBArgs, DataTable)
        TableIdStore.SetLastId(DataTable, id)
        DataTable.RemoveMaxIdExpression()

        isInitId = True
      End If
    End If
  End Sub

#End Region

  Protected Friend Overridable Sub CreateKey(ByVal dataRow As DataRow)
    ' Keys are recomputed through RefreshKeyColumns only when the table has no NewKey column or
    ' NewKey is an expression column; Key is then non-nullable again.
    If Not dataRow Is Nothing _
      AndAlso Not DataTable Is Nothing Then

      If dataRow.RowState = DataRowState.Deleted Then Exit Sub

      If DataTable.Columns.Item("NewKey") Is Nothing _
        OrElse Not String.IsNullOrWhiteSpace(DataTable.Columns.Item("NewKey").Expression) Then
        BaseDataSet.RefreshKeyColumns(DataTable, dataRow)

        If Not DataTable.Columns.Item("Key") Is Nothing Then
          DataTable.Columns.Item("Key").AllowDBNull = False
        End If
      End If

    End If
  End Sub
#End Region

#Region "FindItem"

  Public Function FindItem(ByVal propertyName As String, ByVal value As Object) As T
    ' A blank property name throws.
    If String.IsNullOrWhiteSpace(propertyName) Then Throw New ArgumentNullException("propertyName")

    ' Nothing, an unknown property, an empty Guid, a blank string or DateTime.MinValue all return
    ' Nothing without querying.
    If value Is Nothing Then Return Nothing

    If itemPrps Is Nothing Then
      itemPrps = TypeDescriptor.GetProperties(GetType(T))
    End If

    Dim prp As PropertyDescriptor = itemPrps.Find(propertyName, True)

    If prp Is Nothing Then Return Nothing

    ' The value's runtime type must equal the property type exactly: an Integer for a Long
    ' property throws, and a Nullable property never matches because a boxed value carries the
    ' underlying type.
    If value.GetType IsNot prp.PropertyType Then
      Throw New InvalidOperationException( _
        String.Format("Der Typ {0} der Property {1} stimmmt nicht mit dem Typ des value-Typs {2} überein!", _
                      prp.PropertyType.Name, prp.Name, value.GetType.Name))
    End If

    If prp.PropertyType Is GetType(System.Guid) Then
      If CType(value, Guid) = Guid.Empty Then Return Nothing
    ElseIf prp.PropertyType Is GetType(System.String) Then
      If String.IsNullOrWhiteSpace(value) Then Return Nothing
    ElseIf prp.PropertyType Is GetType(System.DateTime) Then
      If CDate(value) = DateTime.MinValue Then Return Nothing
    End If

    ' Loaded items are searched first.
    Dim retVal As T = (From itm In Me
                       Where Object.Equals(prp.GetValue(itm), value)).FirstOrDefault

    If Not retVal Is Nothing Then
      Return retVal
    Else
      ' When not loaded, a filter such as [Name] = 'O''Brien', [Id] = 42 or a date in invariant
      ' format is built, only matching rows are filled as a partial load, and the list is searched
      ' again.
      Dim where As New System.Text.StringBuilder
      where.Append(prp.Name.AddBrackets("["c, "]"c))
      where.Append(" = ")
      If prp.PropertyType Is GetType(System.DateTime) Then
        where.Append("'")
        where.Append(CDate(value).ToString(System.Globalization.DateTimeFormatInfo.InvariantInfo))
        where.Append("'")
      ElseIf prp.PropertyType.IsNumericType Then
        where.Append(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture))
      Else
        where.Append("'")
        where.Append(value.ToString.Replace("'", "''"))
        where.Append("'")
      End If
      'wurde eingebaut, da man beim LoadData die events noch abhöhren konnte
      Dim undoDisableRefColUpt As Boolean = RefCollectionUpdater.DisableRefCollectionUpdater
      RefCollectionUpdater.DisableRefCollectionUpdater = True 'Events werden nicht ausgelöst
      FillList(True, False, True, where.ToString)
      RefCollectionUpdater.DisableRefCollectionUpdater = undoDisableRefColUpt

      Return (From itm In Me
              Where Object.Equals(prp.GetValue(itm), value)).FirstOrDefault
    End If
  End Function

#End Region

#Region "Update ColumnsWithExpressionColumn"
  ''' <summary>
  ''' Der Expression Column wird neu berechnet und die Werte werden in die DB geschrieben.
  ''' </summary>
  Public Function UpdateColumnsWithExpressionColumn() As Boolean
    ' An empty list needs nothing; otherwise key columns are recomputed for all rows and the table
    ' stored through SaveCore including new items, without Save's events or primary-key check.
    If Count = 0 Then Return True
    If DataTable Is Nothing Then Return False
    BaseDataSet.RefreshKeyColumns(DataTable)
    SetHasChanges()
    Return SaveCore(False, True)
  End Function
#End Region

#Region "Events"

#Region "Raise hasChangeEvent"
  Private Sub OnHasChangesChangedCore(ByVal hasChanges As Boolean)
    ' The Core wrappers check RaiseChangeEvents before calling the overridable On methods, so
    ' every event is suppressed while the switch is off.
    If RaiseChangeEvents = False Then Exit Sub
    OnHasChangesChanged(hasChanges)
  End Sub

  Protected Overridable Sub OnHasChangesChanged(ByVal hasChanges As Boolean)
    If RaiseChangeEvents Then
      RaiseEventHelper.SafeRaiseEvent(Sub()
                                        RaiseEvent HasChangesChanged(Me, New HasChangesEventArgs(hasChanges))
                                      End Sub)
    End If
  End Sub
  Public Event HasChangesChanged As HasChangesEventHandler _
    Implements IDataTableObject(Of T).HasChangesChanged, IDataTableObject.HasChangesChanged, INotifyHasChanges.HasChangesChanged
#End Region

#Region "BeforeCancelling/AfterCancelling"

#Region "Cancel"
  Public Event BeforeCancelling As SavingCancelEventHandler _
    Implements IDataTableObject(Of T).BeforeCancelling, IDataTableObject.BeforeCancelling
  Protected Overridable Sub OnBeforeCancellingCore(ByVal savingCancelEventArgs As SavingCancelEventArgs)
    ' Cancelling events follow the same switch; with events off, BeforeCancelling cannot veto.
    If RaiseChangeEvents = False Then Exit Sub
    OnBeforeCancelling(savingCancelEventArgs)
  End Sub

  Protected Overridable Sub OnBeforeCancelling(ByVal savingCancelEventArgs As SavingCancelEventArgs)
    If RaiseChangeEvents Then
      RaiseEventHelper.SafeRaiseEvent(Sub()
                                        RaiseEvent BeforeCancelling(Me, savingCancelEventArgs)
                                      End Sub)
    End If
  End Sub

  Public Event AfterCancelling As SavingEventHandler _
          Implements IDataTableObject(Of T).AfterCancelling, IDataTableObject.AfterCancelling, IRefCollectionUpdater.AfterCancelling
#End Region

  Protected Overridable Sub OnAfterCancellingCore()
    If RaiseChangeEvents = False Then Exit Sub
    OnAfterCancelling()
  End Sub

  Protected Overridable Sub OnAfterCancelling()
    If RaiseChangeEvents Then
      RaiseEventHelper.SafeRaiseEvent(Sub()
                                        RaiseEvent AfterCancelling(Me, New SavingEventArgs(_hasItemAddedOrRemoved))
                                      End Sub)
    End If
  End Sub
#End Region

#Region "BeforeSaving/AfterSaving"
  Public Event BeforeSaving As SavingCancelEventHandler _
    Implements IDataTableObject(Of T).BeforeSaving, IDataTableObject.BeforeSaving
  Protected Overridable Sub OnBeforeSavingCore(ByVal savingCancelEventArgs As SavingCancelEventArgs)
    If RaiseChangeEvents = False Then Exit Sub
    OnBeforeSaving(savingCancelEventArgs)
  End Sub


  Protected Overridable Sub OnBeforeSaving(ByVal savingCancelEventArgs As SavingCancelEventArgs)
    If RaiseChangeEvents Then
      RaiseEventHelper.SafeRaiseEvent(Sub()
                                        RaiseEvent BeforeSaving(Me, savingCancelEventArgs)
                                      End Sub)
    End If
  End Sub


  Protected Overridable Sub OnAfterSavingCore(ByVal enableRefCollectionUpdater As Boolean)
    If RaiseChangeEvents = False Then Exit Sub
    OnAfterSaving(enableRefCollectionUpdater)
  End Sub
  Protected Overridable Sub OnAfterSaving(ByVal enableRefCollectionUpdater As Boolean)
    ' The caller's enableRefCollectionUpdater is applied globally while AfterSaving runs, and the
    ' previous value is restored afterwards.
    If RaiseChangeEvents = False Then Exit Sub
    Dim RefCollectionUpdaterState As Boolean
    RefCollectionUpdaterState = RefCollectionUpdater.EnableRefCollectionUpdater
    RefCollectionUpdater.EnableRefCollectionUpdater = enableRefCollectionUpdater
    RaiseEventHelper.SafeRaiseEvent(Sub()
                                      RaiseEvent AfterSaving(Me, New SavingEventArgs(_hasItemAddedOrRemoved))
                                    End Sub)
    RefCollectionUpdater.EnableRefCollectionUpdater = RefCollectionUpdaterState
  End Sub
  Public Event AfterSaving As SavingEventHandler _
          Implements IDataTableObject(Of T).AfterSaving, IDataTableObject.AfterSaving, IRefCollectionUpdater.AfterSaving

#End Region

#End Region

#End Region

#End Region

#Region "IDataTableObject(Of T)"

  ''' <summary>
  ''' Explicit interface members forward to the list's own indexer, Count and FindItem.
  ''' </summary>
  Private ReadOnly Property IDataTableObjectOfT_Item(ByVal index As Integer) As T Implements IDataTableObject(Of T).Item
    Get
      Return Me(index)
    End Get
  End Property

  Private ReadOnly Property IDataTableObject_Item(ByVal index As Integer) As IDataRowObject Implements IDataTableObject.Item
    Get
      Return Me(index)
    End Get
  End Property

  Private ReadOnly Property IDataTableObject_Count As Integer Implements IDataTableObject(Of T).Count, IDataTableObject.Count
    Get
      Return Count
    End Get
  End Property

  Private Property IDataTableObject_RaiseChangeEvents As Boolean Implements IDataTableObject(Of T).RaiseChangeEvents, IDataTableObject.RaiseChangeEvents
    Get
      Return MyBase.RaiseChangeEvents
    End Get
    Set(value As Boolean)
      MyBase.RaiseChangeEvents = value
    End Set
  End Property

  ''' <summary>
  ''' AddNew and Remove are reachable only through the interfaces because these Shadows declarations
  ''' are Private.
  ''' </summary>
  Private Shadows Function AddNew() As T Implements IDataTableObject(Of T).AddNew
    Return MyBase.AddNew()
  End Function
  Private Shadows Function IDataTableObject_AddNew() As IDataRowObject Implements IDataTableObject.AddNew
    Return MyBase.AddNew()
  End Function

  Private Shadows Function Remove(ByVal item As T) As Boolean Implements IDataTableObject(Of T).Remove
    Return MyBase.Remove(item)
  End Function
  Private Shadows Function IDataTableObject_Remove(ByVal item As IDataRowObject) As Boolean Implements IDataTableObject.Remove
    Return MyBase.Remove(item)
  End Function

  Private Function IDataTableObjectOfT_FindItem(ByVal propertyName As String, ByVal value As Object) As T Implements IDataTableObject(Of T).FindItem
    Return FindItem(propertyName, value)
  End Function
  Private Function IDataTableObject_FindItem(ByVal propertyName As String, ByVal value As Object) As IDataRowObject Implements IDataTableObject.FindItem
    Return FindItem(propertyName, value)
  End Function

#End Region

#Region "Dictionary"

  ''' <summary>
  ''' Resource lookups are keyed by the runtime type, so derived lists read their own resources.
  ''' </summary>
  Protected Function [Get](ByVal resourceName As String) As String
    Return SRHelper.Get(Me.GetType, resourceName)
  End Function

  Protected Function GetInt(ByVal resourceName As String) As Integer
    Return SRHelper.GetInt(Me.GetType, resourceName)
  End Function

  Protected Function GetBool(ByVal resourceName As String) As Boolean
    Return SRHelper.GetBool(Me.GetType, resourceName)
  End Function

  Protected Function Format(ByVal resourceName As String, ByVal ParamArray args As Object()) As String
    Return SRHelper.Format(Me.GetType, resourceName, args)
  End Function

#End Region

#Region "IRefCollectionUpdater"
  Private ReadOnly Property IRefCollectionUpdater_IsListInstance As Boolean Implements IRefCollectionUpdater.IsListInstance
    Get
      Return IsListInstance
    End Get
  End Property
  Private ReadOnly Property IRefCollectionUpdater_SourceList As IRefCollectionUpdater Implements IRefCollectionUpdater.SourceList
    Get
      Return _sourceList
    End Get
  End Property
  Friend Property PropertyName As String Implements IRefCollectionUpdater.PropertyName
  Private ReadOnly Property IRefCollectionUpdater_DataTable As DataTable Implements IRefCollectionUpdater.DataTable
    Get
      Return DataTable
    End Get
  End Property
  Private Sub RefColUpdater_CallRefresh(ByVal propertyName As String, Optional ByVal raiseChangeEvent As Boolean = True) Implements IRefCollectionUpdater.CallRefresh
    ' Refreshes only when, after clearing the cache, no changes remain, so pending edits are never
    ' overwritten; PropertyChanged then names the given property.
    _hasChanges = False
    If HasChanges = False Then
      Refresh()
      If raiseChangeEvent = True Then OnPropertyChanged(propertyName)
    End If
  End Sub
  Private Sub RefColUpdater_CallRequery(ByVal propertyName As String, Optional ByVal raiseChangeEvent As Boolean = True, Optional ByVal force As Boolean = False) Implements IRefCollectionUpdater.CallRequery
    ' force serves as saveData for both CanRequery and Requery, so a forced requery saves pending
    ' changes first.
    If CanRequery(force) Then
      Requery(force)
      If raiseChangeEvent = True Then OnPropertyChanged(propertyName)
    End If
  End Sub
  Private Function RefColUpdater_CheckHasChanges() As Boolean Implements IRefCollectionUpdater.CheckHasChanges
    ' Recomputes the change state instead of trusting the cached flag.
    _hasChanges = False
    Return HasChanges
  End Function

#End Region

#Region "CollectionView"

  Function CreateView() As ICollectionView Implements ICollectionViewFactory.CreateView
    ' Collection views obtained through ICollectionViewFactory are DataTableObjectView instances
    ' over this list.
    Return New DataTableObjectView(Me)
  End Function

#End Region

#Region "IDisposable Support"
  Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe.

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Me.disposedValue = False Then
      If disposing Then
        ' DataHelper subscriptions go first, so no cleared or loaded event reaches a list being
        ' torn down.
        Me.DestroyDataHelper()
        ' List instances release their baseline and their subscriptions to the source; they never
        ' own a table.
        If Me.IsListInstance = True Then
          Me.DisposeOrigInstanceList()

          If Not _sourceList Is Nothing Then
            WeakEventManager(Of IDataTableObject, EventArgs).RemoveHandler(_sourceList, "DataReloaded", AddressOf SourceList_UpdateList)
            WeakEventManager(Of IDataTableObject, EventArgs).RemoveHandler(_sourceList, "DataRefreshed", AddressOf SourceList_UpdateList)

            _sourceList = Nothing
          End If
        End If
        ' Unregisters from RefCollectionUpdater and frees the instance's table name in
        ' TableNameStore.
        RefCollectionUpdater.RefCollectionUnregister(DirectCast(Me, IRefCollectionUpdater))
        TableNameStore.RemoveFromUdtn(InstanceId)
        MyBase.Clear()
        Me.dataLoaded = False 'Um Neuladen zu gewährleisten

        If Not IsListInstance Then
          If Not DataSet Is Nothing Then
            ' The table object is disposed only when TryRemoveTable reports that it removed the
            ' table.
            If DataSet.TryRemoveTable(InstanceId, DataTableName, TableName) Then Me._dataTable?.Dispose()
          End If
          Me.isDataTableInit = False
          Me._dataTable = Nothing
        End If
      End If
    End If
    ' Marked disposed even when called with disposing False, so later calls do nothing.
    Me.disposedValue = True
  End Sub

  ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Ändern Sie diesen Code nicht. Fügen Sie weiter oben in Dispose(disposing As Boolean) Bereinigungscode ein.
    Dispose(True)
  End Sub

#End Region

End Class
