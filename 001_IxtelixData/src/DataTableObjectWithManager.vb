' Extends the generic list of row objects with a manager reference and a set of named parent
' objects, and keeps both attached to the items it holds. The constructors and Init store the
' manager and hand it to the current items through SetManager, OnFilledOriginalList does the same
' for OriginalList, and InsertItem does it for each added item. Parent objects registered with
' SetParentObj go to the present items at once, are reapplied after each load, refresh or reload,
' and are given to each inserted item. The manager field is not serialized, so after
' deserialization it is Nothing and every manager step skips itself.
Imports Ixtelix.Data.Core

''' <summary>
''' Represents a collection of a certain item of data.
''' </summary>
<Serializable()>
Public MustInherit Class DataTableObject(Of T As {DataRowObject(Of TManager), New}, TManager)
    Inherits DataTableObject(Of T)


    'Zur initialisierung
    <NonSerialized()>
    Private _manager As TManager


    ''' <summary>
    ''' Initialisiert eine Instanz der DataTableObject(Of TEntity) Klasse.
    ''' </summary>
    ''' <param name="manager">Manager der diese Liste verwaltet.</param>
    Protected Sub New(ByVal manager As TManager)
        If manager Is Nothing Then
            Throw New ArgumentNullException("manager")
        End If
        _manager = manager
    End Sub


    ''' <summary>
    ''' The null check of the manager is left to Init, which throws ArgumentNullException for a
    ''' missing manager before it calls the base Init, assigns the manager to the items and applies
    ''' the filter.
    ''' </summary>
    Protected Sub New(ByVal manager As TManager, ByVal dbArgs As Object(), ByVal filterExpression As String, ByVal sort As String, ByVal noLoadData As Boolean, ByVal forceRequery As Boolean)
        Init(manager, dbArgs, filterExpression, sort, noLoadData, forceRequery)


    End Sub

    ''' <summary>
    ''' Initialisiert eine Instanz der DataTableObject(Of TEntity) Klasse.
    ''' </summary>
    Protected Sub New(ByVal manager As TManager, ByVal getList As Func(Of IEnumerable(Of T)), ByVal sort As String, ByVal sourceList As DataTableObject(Of T))
        MyBase.New(getList, sort, sourceList)

        If manager Is Nothing Then
            Throw New ArgumentNullException("manager")
        End If
        If getList Is Nothing Then
            Throw New ArgumentNullException("getList")
        End If
        If sourceList Is Nothing Then
            Throw New ArgumentNullException("sourceList")
        End If
        _manager = manager


        ' Items are given the manager before ApplySort runs, the same order the other constructors
        ' keep.
        SetManager()

        ApplySort()
    End Sub

    ''' <summary>
    ''' Initialisiert eine Instanz der DataTableObject(Of TEntity) Klasse.
    ''' </summary>
    Protected Sub New(ByVal manager As TManager, ByVal filteredList As IEnumerable(Of T), ByVal sort As String, ByVal sourceList As DataTableObject(Of T))
        MyBase.New(filteredList, sort, sourceList)

        If manager Is Nothing Then
            Throw New ArgumentNullException("manager")
        End If
        If filteredList Is Nothing Then
            Throw New ArgumentNullException("filteredList")
        End If
        If sourceList Is Nothing Then
            Throw New ArgumentNullException("sourceList")
        End If
        _manager = manager

        SetManager()

        ApplySort()
    End Sub

    <Obsolete()>
    Protected Sub New(ByVal manager As TManager, ByVal list As IEnumerable(Of T), ByVal sort As String)
        MyBase.New(list, sort)

        If manager Is Nothing Then
            Throw New ArgumentNullException("manager")
        End If
        If list Is Nothing Then
            Throw New ArgumentNullException("list")
        End If
        _manager = manager

        SetManager()

        ApplySort()
    End Sub

    ''' <summary>
    ''' Returns the same field as Manager; the False argument makes any use of it a compiler warning
    ''' rather than an error.
    ''' </summary>
    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbNewLine & "Please use the ""Manager"" property from now on!", False)>
    <System.Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Browsable(False)>
    Protected ReadOnly Property Parent As TManager
        Get
            Return _manager
        End Get
    End Property

    ''' <summary>
    ''' Manager to this list.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property Manager As TManager
        Get
            Return _manager
        End Get
    End Property

    ''' <summary>
    ''' Parent objects keyed by property name; the default comparer makes the keys case-sensitive,
    ''' and SetParentObj never stores Nothing.
    ''' </summary>
    Private ReadOnly parentObjs As New Dictionary(Of String, Ixtelix.Data.DataRowObject(Of TManager))
    Protected Sub SetParentObj(Of TParentObj As Ixtelix.Data.DataRowObject(Of TManager))(ByVal propertyName As String, ByVal parentObj As TParentObj)

        If String.IsNullOrWhiteSpace(propertyName) Then
            Throw New ArgumentNullException("propertyName")
        End If

        If parentObj Is Nothing Then
            Throw New ArgumentNullException("parentObj")
        End If

        ' An existing name is overwritten, so the last object set under a name wins.
        If parentObjs.ContainsKey(propertyName) Then
            parentObjs(propertyName) = parentObj
        Else
            parentObjs.Add(propertyName, parentObj)
        End If

        ' Items already in the list receive the object now; items inserted or loaded later get it
        ' from InsertItem and SetParentObjs.
        For Each dtm In Me
            dtm.SetRelObject(propertyName, parentObj)
        Next

    End Sub

    ''' <summary>
    ''' Gibt das ParentObje mit dem angegebenen Namen ab. Wenn es keines gibt wird <c>Nothing</c> zurück gegeben.
    ''' </summary>
    ''' <typeparam name="TParentObj">Type of the ParentObj.</typeparam>
    ''' <param name="propertyName">Name of the ParentObj.</param>
    Protected Function GetParentObj(Of TParentObj As Ixtelix.Data.DataRowObject(Of TManager))(ByVal propertyName As String) As TParentObj
        If String.IsNullOrWhiteSpace(propertyName) Then
            Throw New ArgumentNullException("propertyName")

        End If

        ' A name that was never set yields Nothing rather than an exception.
        If Me.parentObjs.Count = 0 Then Return Nothing

        If Not Me.parentObjs.ContainsKey(propertyName) Then Return Nothing

        ' The stored value is converted to TParentObj, so an entry set under this name with an
        ' incompatible type fails here at run time.
        Return parentObjs.Item(propertyName)
    End Function

    ''' <summary>
    ''' Die Logic für das Initialisieren der Liste.
    ''' </summary>
    Protected Overridable Overloads Sub Init(ByVal parent As TManager, ByVal dbArgs As Object(), ByVal filterExpression As String, ByVal sort As String, ByVal noLoadData As Boolean, ByVal forceRequery As Boolean, Optional ByVal dataTableName As String = "", Optional filteringOnServer As Boolean = False)

        If parent Is Nothing Then
            Throw New ArgumentNullException("parent")
        End If

        ' The manager is stored before the base Init because OnFilledOriginalList and InsertItem
        ' pass it to items only when it is not Nothing.
        _manager = parent

        Init(dbArgs, filterExpression, sort, noLoadData, forceRequery, dataTableName, filteringOnServer, True)

        SetManager()

        ApplyFilter()
    End Sub

    Private Sub SetManager()
        ' Covers only the items the list itself enumerates; OriginalList is handled separately by
        ' SetManagerOrigList.
        If Me.Count = 0 Then Return
        If Me._manager Is Nothing Then Return

        For Each item As T In Me
            item.SetManager(Me._manager)
        Next
    End Sub

    Private Sub SetManagerOrigList()
        If Me.OriginalList.Count = 0 Then Return
        If Me._manager Is Nothing Then Return

        For Each item As T In Me.OriginalList
            item.SetManager(Me._manager)
        Next
    End Sub


    Private Sub SetParentObjs()
        ' Every item receives every registered parent object, so k items and n names mean k times
        ' n SetRelObject calls; entries whose value is Nothing are skipped.
        If Me.parentObjs.Count = 0 Then Return
        If Me.Count = 0 Then Return

        For Each itm In Me
            For Each parKv In Me.parentObjs
                If parKv.Value Is Nothing Then Continue For
                itm.SetRelObject(parKv.Key, parKv.Value)
            Next
        Next

    End Sub
    Protected Overrides Sub OnFilledOriginalList()

        ' Runs before the base hook, so the original items already carry the manager when the base
        ' hook runs.
        If Me._manager IsNot Nothing Then
            Me.SetManagerOrigList()
        End If

        MyBase.OnFilledOriginalList()
    End Sub

    Protected Overrides Sub OnDataLoaded()
        ' Parent objects are reapplied before the base hook, so the items present after the load
        ' carry them when that hook runs; refresh and reload below keep the same order.
        SetParentObjs()
        MyBase.OnDataLoaded()

    End Sub

    Protected Overrides Sub OnDataRefreshed()
        SetParentObjs()
        MyBase.OnDataRefreshed()
    End Sub

    Protected Overrides Sub OnDataReloaded()
        SetParentObjs()
        MyBase.OnDataReloaded()
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As T)
        ' The manager is assigned before the item enters the list and the parent objects only
        ' after the base InsertItem; a Nothing item reaches the base without either.
        If item IsNot Nothing AndAlso Me._manager IsNot Nothing Then
            item.SetManager(Me._manager)
        End If

        MyBase.InsertItem(index, item)
        If item IsNot Nothing AndAlso Me.parentObjs.Count > 0 Then
            For Each parKv In Me.parentObjs
                If parKv.Value Is Nothing Then Continue For
                item.SetRelObject(parKv.Key, parKv.Value)
            Next

        End If

    End Sub

End Class
