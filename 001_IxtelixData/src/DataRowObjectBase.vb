Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml.Serialization
Imports Ixtelix.Core

#Region "Business Object Base Class (non-generic)"
''' <summary>
''' Basis aller Entitäten: eine Zeile einer DataTableObject-Liste. Die Eigenschaften lesen und
''' schreiben ihre Werte über GetRowValue/SetRowValue in die DataRow der Liste. Werte, die gesetzt
''' werden, bevor die Zeile einer Tabelle angehört (z.B. im Konstruktor), werden gehalten und mit
''' InitDataRow in die neue DataRow übernommen.
''' </summary>
<Serializable()>
Public MustInherit Class DataRowObject
    Inherits DataErrorInfo
    Implements IDataRowObject, INotifyHasChanges, INotifyPropertyChanged, INotifyPropertyChanging, IRefObjHelper

#Region "Fields"
    <NonSerialized()>
    Private _dataRow As DataRow
    <NonSerialized()>
    Private _dataTable As DataTable
    <NonSerialized()>
    Private _myCollection As IDataTableObject
    <NonSerialized()>
    Private _sourceColumnInfo As SourceColumnInfo
    <NonSerialized()>
    Private _refObjs As RefObjHelper(Of DataRowObject, Object)
    <NonSerialized()>
    Private _pkProperties As PropertyDescriptor()
    <NonSerialized()>
    Private _uixProperties As PropertyDescriptor()

    Private ReadOnly _pendingValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _changedProperties As New List(Of String)
    Private _raiseChangeEvents As Boolean = True
    Private _hasChanges As Boolean
    Private _editing As Boolean

    ''' <summary>
    ''' Property names per entity type and field name, for the change notifications of SetRowValue.
    ''' </summary>
    Private Shared ReadOnly propertyNames As New Dictionary(Of Type, Dictionary(Of String, String))
#End Region

#Region "Constructors"
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Eine Zeile, die ihre DataRow schon hat (z.B. aus einer eigenen Tabelle).
    ''' </summary>
    Protected Sub New(ByVal dataRow As DataRow)
        If dataRow IsNot Nothing Then
            _dataTable = dataRow.Table
            _dataRow = dataRow
        End If
    End Sub
#End Region

#Region "Properties"
    <Browsable(False), XmlIgnore(), EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property DataRow As DataRow Implements IDataRowObject.DataRow
        Get
            Return _dataRow
        End Get
    End Property

    <Browsable(False), XmlIgnore(), EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property MyCollection As IDataTableObject Implements IDataRowObject.MyCollection
        Get
            Return _myCollection
        End Get
    End Property

    <Browsable(False), XmlIgnore(), EditorBrowsable(EditorBrowsableState.Advanced)>
    Public ReadOnly Property DataSet As BaseDataSet Implements IDataRowObject.DataSet
        Get
            Return _myCollection?.DataSet
        End Get
    End Property

    <Browsable(False), XmlIgnore(), EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property SourceColumnInfo As SourceColumnInfo Implements IDataRowObject.SourceColumnInfo
        Get
            If _sourceColumnInfo Is Nothing AndAlso _myCollection IsNot Nothing Then
                _sourceColumnInfo = New SourceColumnInfo(_myCollection.SourceTableInfo, New ReadOnlyCollection(Of PropertyInfo)(Me.GetType.GetProperties()))
            End If
            Return _sourceColumnInfo
        End Get
    End Property

    ''' <summary>
    ''' Neu, solange die Zeile noch nicht gespeichert ist (keine, eine losgelöste oder eine
    ''' hinzugefügte DataRow).
    ''' </summary>
    <Browsable(False), XmlIgnore()>
    Public ReadOnly Property IsNew As Boolean Implements IDataRowObject.IsNew
        Get
            Return _dataRow Is Nothing OrElse _dataRow.RowState = DataRowState.Detached OrElse _dataRow.RowState = DataRowState.Added
        End Get
    End Property

    <Browsable(False), XmlIgnore()>
    Public ReadOnly Property HasChanges As Boolean Implements IDataRowObject.HasChanges, INotifyHasChanges.HasChanges
        Get
            Return _hasChanges
        End Get
    End Property

    <Browsable(False), XmlIgnore(), EditorBrowsable(EditorBrowsableState.Advanced)>
    Public ReadOnly Property IsDisposed As Boolean Implements IDataRowObject.IsDisposed
        Get
            Return _myCollection IsNot Nothing AndAlso _myCollection.IsDisposed
        End Get
    End Property

    <Browsable(False), XmlIgnore(), EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property BulkImport As Boolean Implements IDataRowObject.BulkImport
        Get
            Return _myCollection IsNot Nothing AndAlso _myCollection.BulkImport
        End Get
    End Property

    ''' <summary>
    ''' Schaltet PropertyChanged/-Changing, HasChangesChanged und die Speicher-Ereignisse der
    ''' Zeile ein oder aus; die Werte werden weiterhin gesetzt.
    ''' </summary>
    <Browsable(False), XmlIgnore()>
    Public Property RaiseChangeEvents As Boolean
        Get
            Return _raiseChangeEvents
        End Get
        Set(ByVal value As Boolean)
            _raiseChangeEvents = value
        End Set
    End Property

    ''' <summary>
    ''' Zwischen BeginEdit und EndEdit/CancelEdit.
    ''' </summary>
    Friend ReadOnly Property Editing As Boolean
        Get
            Return _editing
        End Get
    End Property

    Friend ReadOnly Property HasChangedPrps As Boolean
        Get
            Return _changedProperties.Count > 0
        End Get
    End Property

    Protected ReadOnly Property DataTable As DataTable
        Get
            Return _dataTable
        End Get
    End Property

    Friend ReadOnly Property PkProperties As PropertyDescriptor()
        Get
            If _pkProperties Is Nothing Then _pkProperties = DataRowObjectExtensions.GetPkProperties(Me)
            Return _pkProperties
        End Get
    End Property

    Friend ReadOnly Property UixProperties As PropertyDescriptor()
        Get
            If _uixProperties Is Nothing Then _uixProperties = DataRowObjectExtensions.GetUixProperties(Me)
            Return _uixProperties
        End Get
    End Property

    Private ReadOnly Property RefObjs As RefObjHelper(Of DataRowObject, Object)
        Get
            If _refObjs Is Nothing Then _refObjs = New RefObjHelper(Of DataRowObject, Object)(Me)
            Return _refObjs
        End Get
    End Property

    Private ReadOnly Property IDataRowObject_HasErrors As Boolean Implements IDataRowObject.HasErrors
        Get
            Return HasErrors
        End Get
    End Property

    Private ReadOnly Property IDataRowObject_Error As String Implements IDataRowObject.Error
        Get
            Return [Error]
        End Get
    End Property
#End Region

#Region "Row values"
    ''' <summary>
    ''' Liest den Wert der Spalte; DBNull (oder noch kein Wert) gibt defaultValue.
    ''' </summary>
    Protected Overridable Function GetRowValue(Of T)(ByVal fieldName As String, Optional ByVal defaultValue As T = Nothing) As T
        Dim value As Object = Nothing
        If _dataRow Is Nothing Then
            If Not _pendingValues.TryGetValue(fieldName, value) Then Return defaultValue
        ElseIf _dataRow.RowState = DataRowState.Deleted Then
            value = _dataRow(fieldName, DataRowVersion.Original)
        ElseIf _dataRow.RowState = DataRowState.Detached AndAlso Not _dataRow.HasVersion(DataRowVersion.Proposed) Then
            ' A deleted row holds no data once it is saved (005 Report reads its Key in OnAfterSaving).
            Return defaultValue
        Else
            value = _dataRow(fieldName)
        End If

        If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
        ' Guid keys are held as strings on SQL Anywhere (ChangeGuidToStringCol).
        If GetType(T) Is GetType(Guid) AndAlso TypeOf value Is String Then Return CType(DataTableExtensions.ValueToGuid(value), T)
        Return CType(value, T)
    End Function

    ''' <summary>
    ''' Schreibt den Wert in die Spalte (Nothing als DBNull). Ein geänderter Wert markiert die
    ''' Zeile als geändert und meldet die Eigenschaft der Spalte; relPropertyName nennt das
    ''' zugehörige Bezugsobjekt (z.B. das über einen Fremdschlüssel geladene), das dann neu
    ''' ermittelt werden muss.
    ''' </summary>
    Protected Overridable Sub SetRowValue(Of T)(ByVal fieldName As String, ByVal value As T, Optional ByVal relPropertyName As String = Nothing)
        Dim newValue As Object = If(value Is Nothing, DBNull.Value, CObj(value))
        Dim oldValue As Object = DBNull.Value
        If _dataRow Is Nothing Then InitDataRow()

        If _dataRow Is Nothing Then
            If _pendingValues.TryGetValue(fieldName, oldValue) AndAlso Object.Equals(oldValue, newValue) Then Return
        Else
            Dim col As DataColumn = _dataRow.Table.Columns(fieldName)
            If col Is Nothing Then Throw New ArgumentException(String.Format("Die Spalte ""{0}"" ist in der Tabelle ""{1}"" nicht vorhanden.", fieldName, _dataRow.Table.TableName), "fieldName")
            If col.DataType Is GetType(String) AndAlso TypeOf newValue Is Guid Then newValue = newValue.ToString
            oldValue = _dataRow(col)
            If Object.Equals(oldValue, newValue) Then Return
            _dataRow.Table.ValidateValue(fieldName, newValue)
        End If

        Dim propertyName As String = GetPropertyName(fieldName)
        ' With RaiseChangeEvents off no change handler runs, the overrides included (005
        ' ReportTrees.InsertItem copies the parent's values that way).
        Dim raiseEvents As Boolean = RaiseChangeEvents
        Dim hasRel As Boolean = Not String.IsNullOrWhiteSpace(relPropertyName)
        If raiseEvents Then OnPropertyChanging(propertyName)
        If raiseEvents AndAlso hasRel Then OnPropertyChanging(relPropertyName)

        If _dataRow Is Nothing Then
            _pendingValues(fieldName) = newValue
        Else
            _dataRow(fieldName) = newValue
        End If

        If Not _changedProperties.Contains(propertyName) Then _changedProperties.Add(propertyName)
        If hasRel Then RemoveRelObject(relPropertyName, False)

        SetHasChanges()
        If raiseEvents Then OnPropertyChanged(propertyName)
        If raiseEvents AndAlso hasRel Then OnPropertyChanged(relPropertyName)
    End Sub

    ''' <summary>
    ''' Die Eigenschaft zur Spalte: die gleichnamige, sonst die erste, deren EntityMemberMetadata
    ''' diese Spalte nennt, sonst der Spaltenname selbst.
    ''' </summary>
    Private Function GetPropertyName(ByVal fieldName As String) As String
        Dim names As Dictionary(Of String, String) = Nothing
        SyncLock propertyNames
            If Not propertyNames.TryGetValue(Me.GetType, names) Then
                names = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim prps = TypeDescriptor.GetProperties(Me.GetType).Cast(Of PropertyDescriptor)()
                For Each prp In prps
                    Dim fn = prp.GetFieldName
                    If Not String.IsNullOrWhiteSpace(fn) AndAlso Not names.ContainsKey(fn) Then names.Add(fn, prp.Name)
                Next
                For Each prp In prps
                    names(prp.Name) = prp.Name
                Next
                propertyNames.Add(Me.GetType, names)
            End If
        End SyncLock
        Dim result As String = Nothing
        Return If(names.TryGetValue(fieldName, result), result, fieldName)
    End Function

    ''' <summary>
    ''' Liest eine Binärspalte dieser (gespeicherten) Zeile direkt aus der Datenbank.
    ''' </summary>
    Protected Function ReadBinaryData(ByVal dbColumnName As String) As Byte()
        Return BinaryDataHelper.ReadBinaryDataCore(Me, dbColumnName)
    End Function

    ''' <summary>
    ''' Schreibt eine Binärspalte dieser (gespeicherten) Zeile direkt in die Datenbank.
    ''' </summary>
    Protected Function WriteBinaryData(ByVal dbColumnName As String, ByVal binData As Byte()) As Boolean
        Return BinaryDataHelper.WriteBinaryDataCore(Me, dbColumnName, binData)
    End Function

    ''' <summary>
    ''' Übernimmt die Werte dieser Zeile in target, ohne Primärschlüssel, berechnete und
    ''' automatisch gezählte Spalten; target erhält dafür eine neue, losgelöste DataRow.
    ''' </summary>
    Protected Friend Sub CopyPrps(ByVal target As DataRowObject)
        If target Is Nothing Then Throw New ArgumentNullException("target")
        If _dataRow Is Nothing Then
            For Each itm In _pendingValues
                target._pendingValues(itm.Key) = itm.Value
            Next
            Return
        End If
        target.SetDataTable(_dataRow.Table, False)
        target.InitDataRow()
        For Each col As DataColumn In _dataRow.Table.Columns
            If col.AutoIncrement OrElse col.ReadOnly OrElse Not String.IsNullOrEmpty(col.Expression) OrElse _dataRow.Table.PrimaryKey.Contains(col) Then Continue For
            target._dataRow(col.ColumnName) = If(_dataRow.RowState = DataRowState.Deleted, _dataRow(col, DataRowVersion.Original), _dataRow(col))
        Next
    End Sub
#End Region

#Region "Wiring by the list"
    Friend Sub SetMyCollection(ByVal collection As IDataTableObject)
        If Not Object.Equals(_myCollection, collection) Then
            _myCollection = collection
            _sourceColumnInfo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Ordnet die Zeile der Tabelle ihrer Liste zu. resetDataRow: die Zeile bekommt ihre DataRow
    ''' danach mit SetDataRow. Sonst bleibt eine vorhandene DataRow; gehört sie als losgelöste
    ''' Zeile zu einer anderen Tabelle, werden ihre Werte in eine DataRow dieser Tabelle übernommen.
    ''' </summary>
    Friend Sub SetDataTable(ByVal dataTable As DataTable, Optional ByVal resetDataRow As Boolean = True)
        _dataTable = dataTable
        If resetDataRow Then
            _dataRow = Nothing
        ElseIf _dataRow IsNot Nothing AndAlso dataTable IsNot Nothing AndAlso _dataRow.Table IsNot dataTable AndAlso _dataRow.RowState = DataRowState.Detached Then
            Dim oldRow As DataRow = _dataRow
            _dataRow = dataTable.NewRow()
            For Each col As DataColumn In oldRow.Table.Columns
                If dataTable.Columns.Contains(col.ColumnName) AndAlso Not dataTable.Columns(col.ColumnName).ReadOnly AndAlso String.IsNullOrEmpty(dataTable.Columns(col.ColumnName).Expression) Then
                    _dataRow(col.ColumnName) = oldRow(col)
                End If
            Next
        End If
    End Sub

    Friend Sub SetDataRow(ByVal dataRow As DataRow)
        _dataRow = dataRow
        If dataRow IsNot Nothing Then _dataTable = dataRow.Table
    End Sub

    ''' <summary>
    ''' Eine frisch geladene Zeile: keine Änderungen, kein Bearbeiten, keine gehaltenen Werte.
    ''' </summary>
    Friend Sub ResetFlags()
        _hasChanges = False
        _editing = False
        _changedProperties.Clear()
        _pendingValues.Clear()
    End Sub

    ''' <summary>
    ''' Legt die (losgelöste) DataRow der Zeile in der Tabelle ihrer Liste an und übernimmt die
    ''' bisher gehaltenen Werte.
    ''' </summary>
    Friend Sub InitDataRow()
        If _dataRow IsNot Nothing OrElse _dataTable Is Nothing Then Return
        _dataRow = _dataTable.NewRow()
        For Each itm In _pendingValues
            If _dataTable.Columns.Contains(itm.Key) Then _dataRow(itm.Key) = itm.Value
        Next
        _pendingValues.Clear()
    End Sub

    ''' <summary>
    ''' Beendet das Bearbeiten während eines Bulk-Imports, ohne die Zeile der Liste anzumelden.
    ''' </summary>
    Friend Sub BulkEndEdit()
        _editing = False
        If _dataRow IsNot Nothing AndAlso _dataRow.RowState <> DataRowState.Detached Then _dataRow.EndEdit()
    End Sub
#End Region

#Region "Reference data"
    Friend Function SaveReferenceDataCore() As Boolean
        Return SaveReferenceData()
    End Function

    Friend Function DeleteReferenceDataCore() As Boolean
        Return DeleteReferenceData()
    End Function

    Friend Function UpdateReferenceDataCore(ByVal action As UpdateAction, ByVal raiseChangeEvents As Boolean) As Boolean
        Return UpdateReferenceData(action, raiseChangeEvents)
    End Function

    ''' <summary>
    ''' Speichert abhängige Daten, nachdem die Liste die Zeile gespeichert hat. False bricht ab.
    ''' </summary>
    Protected Overridable Function SaveReferenceData() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Löscht abhängige Daten, bevor die Liste die Zeile löscht. False bricht ab.
    ''' </summary>
    Protected Overridable Function DeleteReferenceData() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Gleicht abhängige Daten an, wenn die Liste speichert, verwirft oder löscht. False bricht ab.
    ''' Die verbundenen Listen mit Änderungen werden gespeichert bzw. verworfen (die Liste setzt
    ''' danach ihre Änderungs-Kennzeichen zurück); ihre Zeilen löscht DeleteReferenceData.
    ''' </summary>
    Protected Overridable Function UpdateReferenceData(ByVal action As UpdateAction, ByVal raiseChangeEvents As Boolean) As Boolean
        If _refObjs Is Nothing OrElse action = UpdateAction.Delete Then Return True
        For Each lst In _refObjs.RefObjList.Values.OfType(Of IDataTableObject)().Where(Function(itm) itm.HasChanges).ToList()
            If action = UpdateAction.Save Then
                If Not lst.Save() Then Return False
            Else
                lst.Cancel()
            End If
        Next
        Return True
    End Function
#End Region

#Region "Related objects"
    Protected Friend Sub SetRelObject(Of T)(ByVal propertyName As String, ByVal value As T)
        RefObjs.SetRefObj(propertyName, value)
    End Sub

    Protected Function GetRelObject(Of T)(ByVal propertyName As String) As T
        Return CType(RefObjs.GetRefObj(propertyName), T)
    End Function

    Protected Sub RemoveRelObject(ByVal propertyName As String, ByVal raiseChangedEvent As Boolean)
        RefObjs.RemoveRefObj(propertyName, raiseChangedEvent)
    End Sub

    Public Sub ResetRelObjects(Optional ByVal raiseChangedEvent As Boolean = True)
        RefObjs.ResetRefObjs(raiseChangedEvent)
    End Sub

    ''' <summary>
    ''' Lädt die verbundenen Listen neu (die ohne ausstehende Änderungen, mit force alle).
    ''' </summary>
    Public Sub TryRequeryRelObjects(Optional ByVal force As Boolean = False)
        RefObjs.TryRequeryRefObjs(force)
    End Sub

    ''' <summary>
    ''' Nach dem Speichern oder Verwerfen der Liste: die Änderungs-Kennzeichen der verbundenen
    ''' Listen werden zurückgesetzt (sie ermitteln sie beim nächsten Lesen neu), mit
    ''' includeRelRows auch die der verbundenen Zeilen, deren DataRow nichts Ausstehendes hat.
    ''' </summary>
    Friend Sub RelObjectsSetNoHasChanges(ByVal includeRelRows As Boolean)
        If _refObjs Is Nothing Then Return
        For Each obj In _refObjs.RefObjList.Values.OfType(Of INotifyHasChanges)().ToList()
            Dim row = TryCast(obj, DataRowObject)
            If row Is Nothing Then
                obj.SetNoHasChanges()
            ElseIf includeRelRows Then
                row.TrySetNoHasChanges()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Die Fehler dieser Zeile und der Zeilen ihrer verbundenen Listen.
    ''' </summary>
    Public Function GetRelErrorMsgs() As ErrorMsgDictionary Implements IDataRowObject.GetRelErrorMsgs
        Dim result As New ErrorMsgDictionary
        ' Reading Error runs Validating, which fills ErrorMsgs anew.
        If HasErrors Then result.AddRange(ErrorMsgs)
        If _refObjs IsNot Nothing Then
            For Each lst In _refObjs.RefObjList.Values.OfType(Of IDataTableObject)()
                result.AddRange(lst.GetRelErrorMsgs())
            Next
        End If
        Return result
    End Function
#End Region

#Region "HasChanges"
    Friend Sub SetNoHasChanges() Implements INotifyHasChanges.SetNoHasChanges
        If _hasChanges Then
            _hasChanges = False
            OnHasChangesChanged(False)
        End If
    End Sub

    Friend Sub SetHasChanges() Implements INotifyHasChanges.SetHasChanges, IRefObjHelper.SetHasChanges
        If Not _hasChanges Then
            _hasChanges = True
            OnHasChangesChanged(True)
        End If
    End Sub

    ''' <summary>
    ''' Ein verbundenes Objekt meldet keine Änderungen mehr: die Zeile ist ungeändert, wenn auch
    ''' ihre eigene DataRow nichts Ausstehendes hat.
    ''' </summary>
    Private Sub TrySetNoHasChanges() Implements IRefObjHelper.TrySetNoHasChanges
        If _dataRow IsNot Nothing AndAlso _dataRow.RowState = DataRowState.Unchanged AndAlso Not _dataRow.HasVersion(DataRowVersion.Proposed) Then SetNoHasChanges()
    End Sub

    Friend Sub ClearChangedPropertyList()
        _changedProperties.Clear()
    End Sub

    ''' <summary>
    ''' Nach dem Verwerfen: die geänderten Eigenschaften melden ihre wiederhergestellten Werte.
    ''' </summary>
    Friend Sub ResetProperties()
        Dim names = _changedProperties.ToList()
        _changedProperties.Clear()
        For Each name In names
            OnPropertyChanged(name)
        Next
    End Sub

    Protected Overridable Sub OnHasChangesChanged(ByVal hasChanges As Boolean)
        If Not RaiseChangeEvents Then Return
        RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent HasChangesChanged(Me, New HasChangesEventArgs(hasChanges)))
    End Sub
#End Region

#Region "Save, Cancel, Delete"
    ''' <summary>
    ''' Speichert über die Liste der Zeile (mit deren übrigen Änderungen).
    ''' </summary>
    Public Function Save(Optional ByVal enableRefCollectionUpdater As Boolean = False) As Boolean Implements IDataRowObject.Save
        If _myCollection Is Nothing Then Throw New InvalidOperationException("Die Zeile gehört zu keiner Liste und kann nicht gespeichert werden.")
        Dim added As Boolean = IsNew
        Dim e As New SavingCancelEventArgs(added)
        OnBeforeSaving(e)
        If e.Cancel Then Return False
        EndEdit()
        Dim result As Boolean = _myCollection.Save(enableRefCollectionUpdater)
        If result Then OnAfterSaving(added)
        Return result
    End Function

    ''' <summary>
    ''' Verwirft die Änderungen dieser Zeile; eine neue Zeile verlässt ihre Liste.
    ''' </summary>
    Public Sub Cancel() Implements IDataRowObject.Cancel
        Dim added As Boolean = IsNew
        Dim e As New SavingCancelEventArgs(added)
        OnBeforeCancelling(e)
        If e.Cancel Then Return
        CancelEdit()
        If Not added AndAlso _dataRow IsNot Nothing AndAlso _dataRow.RowState = DataRowState.Modified Then _dataRow.RejectChanges()
        ResetProperties()
        SetNoHasChanges()
        OnAfterCancelling(added)
    End Sub

    ''' <summary>
    ''' Nimmt die Zeile aus ihrer Liste; gelöscht wird sie beim nächsten Speichern der Liste.
    ''' </summary>
    Public Function Delete() As Boolean Implements IDataRowObject.Delete
        If _myCollection Is Nothing Then Return False
        Return _myCollection.Remove(Me)
    End Function
#End Region

#Region "IEditableObject"
    Public Overridable Sub BeginEdit() Implements IEditableObject.BeginEdit
        If _editing Then Return
        _editing = True
        If _dataRow IsNot Nothing AndAlso _dataRow.RowState <> DataRowState.Detached Then _dataRow.BeginEdit()
    End Sub

    ''' <summary>
    ''' Beendet das Bearbeiten; eine neue Zeile meldet sich damit bei ihrer Liste an (AddMe).
    ''' </summary>
    Public Overridable Sub EndEdit() Implements IEditableObject.EndEdit
        If _editing Then
            _editing = False
            If _dataRow IsNot Nothing AndAlso _dataRow.RowState <> DataRowState.Detached Then _dataRow.EndEdit()
        End If
        If _myCollection IsNot Nothing AndAlso (_dataRow Is Nothing OrElse _dataRow.RowState = DataRowState.Detached) Then
            RaiseEvent AddMe(Me, New AddRemoveMeEventArgs(Me))
        End If
    End Sub

    ''' <summary>
    ''' Verwirft die Bearbeitung seit BeginEdit; eine neue Zeile meldet sich bei ihrer Liste ab
    ''' (RemoveMe).
    ''' </summary>
    Public Overridable Sub CancelEdit() Implements IEditableObject.CancelEdit
        If _editing Then
            _editing = False
            If _dataRow IsNot Nothing AndAlso _dataRow.RowState <> DataRowState.Detached Then _dataRow.CancelEdit()
        End If
        If IsNew AndAlso _myCollection IsNot Nothing Then
            RaiseEvent RemoveMe(Me, New AddRemoveMeEventArgs(Me))
        End If
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' Eine neue Zeile will in die Tabelle ihrer Liste.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Event AddMe As AddRemoveMeEventHandler
    ''' <summary>
    ''' Eine neue Zeile wurde verworfen.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Event RemoveMe As AddRemoveMeEventHandler

    Public Event HasChangesChanged As HasChangesEventHandler Implements IDataRowObject.HasChangesChanged, INotifyHasChanges.HasChangesChanged
    Public Event RelCollectionChanged As RelCollectionChangedEventHandler Implements IDataRowObject.RelCollectionChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging
    Public Event BeforeSaving As SavingCancelEventHandler Implements IDataRowObject.BeforeSaving
    Public Event AfterSaving As SavingEventHandler Implements IDataRowObject.AfterSaving
    Public Event BeforeCancelling As SavingCancelEventHandler Implements IDataRowObject.BeforeCancelling
    Public Event AfterCancelling As SavingEventHandler Implements IDataRowObject.AfterCancelling

    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        If Not RaiseChangeEvents Then Return
        RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName)))
    End Sub

    Protected Overridable Sub OnPropertyChanging(ByVal propertyName As String)
        If Not RaiseChangeEvents Then Return
        RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(propertyName)))
    End Sub

    ''' <summary>
    ''' A related object that a getter fills in or drops (RefObjHelper) is only announced to the
    ''' listeners; the OnPropertyChanging/Changed overrides hear of it through SetRowValue's
    ''' relPropertyName when its key changes (005 Parameter reads ParameterType there).
    ''' </summary>
    Private Sub IRefObjHelper_OnPropertyChanged(ByVal propertyName As String) Implements IRefObjHelper.OnPropertyChanged
        If Not RaiseChangeEvents Then Return
        RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName)))
    End Sub

    Private Sub IRefObjHelper_OnPropertyChanging(ByVal propertyName As String) Implements IRefObjHelper.OnPropertyChanging
        If Not RaiseChangeEvents Then Return
        RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(propertyName)))
    End Sub

    Protected Overridable Sub OnRelCollectionChanged(ByVal propertyName As String, ByVal notifyCollectionChangedEventArgs As NotifyCollectionChangedEventArgs) Implements IRefObjHelper.OnRelCollectionChanged
        If Not RaiseChangeEvents Then Return
        RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent RelCollectionChanged(Me, New RelCollectionChangedEventArgs(propertyName, notifyCollectionChangedEventArgs)))
    End Sub

    Protected Overridable Sub OnBeforeSaving(ByVal e As SavingCancelEventArgs)
        If Not RaiseChangeEvents Then Return
        RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent BeforeSaving(Me, e))
    End Sub

    Protected Overridable Sub OnAfterSaving(ByVal hasItemAddedOrRemoved As Boolean)
        If Not RaiseChangeEvents Then Return
        RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent AfterSaving(Me, New SavingEventArgs(hasItemAddedOrRemoved)))
    End Sub

    Protected Overridable Sub OnBeforeCancelling(ByVal e As SavingCancelEventArgs)
        If Not RaiseChangeEvents Then Return
        RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent BeforeCancelling(Me, e))
    End Sub

    Protected Overridable Sub OnAfterCancelling(ByVal hasItemAddedOrRemoved As Boolean)
        If Not RaiseChangeEvents Then Return
        RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent AfterCancelling(Me, New SavingEventArgs(hasItemAddedOrRemoved)))
    End Sub
#End Region

End Class
#End Region
