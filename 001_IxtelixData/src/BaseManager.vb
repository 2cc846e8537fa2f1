' Wraps a shared data set of type T and re-raises its property-changing, property-changed and
' connection-string events as this manager's own, using weak subscriptions, while passing its
' provider name and connection string straight through. Derived classes keep child managers and
' child collections in two registries keyed by property name, using the protected Set/Get methods.
' Those methods raise PropertyChanging and PropertyChanged around each store, dispose replaced
' children, and trigger lazy loading on read. Children that implement INotifyHasChanges are
' subscribed, so this manager's HasChanges turns true as soon as one child reports changes and
' false only once no registered child still has any. Collection-changed events from stored
' collections are re-raised as RelCollectionChanged, tagged with the property name, and the data
' set's DSDestroyed event empties the collection registry.
Imports System.ComponentModel
Imports System.Windows
Imports Ixtelix.Data.Core
Imports Ixtelix.Core
Imports System.Collections.Specialized

''' <summary>
''' Derived classes pass their data set to the protected constructor and back their child properties
''' with SetManager/GetManager and SetCollection/GetCollection, using the property name as the key.
''' </summary>
Public MustInherit Class BaseManager(Of T As BaseDataSet)
    Implements INotifyPropertyChanged
    Implements INotifyPropertyChanging
    Implements INotifyHasChanges
    Implements IDisposable

    ''' <summary>
    ''' Set once in the constructor and never replaced, so every child manager and collection of
    ''' this manager works against the same data set.
    ''' </summary>
    Private ReadOnly _DS As T
    ''' <summary>
    ''' Changed only through SetHasChanges and SetNoHasChanges, so that each real flip raises
    ''' PropertyChanging, HasChangesChanged and PropertyChanged in that order.
    ''' </summary>
    Private _hasChanges As Boolean
#Region "Fields"
    ''' <summary>
    ''' A key exists only while a non-null collection is stored under it; storing Nothing removes
    ''' the key instead of keeping a null entry.
    ''' </summary>
    Private ReadOnly internalCollections As New Dictionary(Of String, IEnumerable)
    ''' <summary>
    ''' Managers and collections have separate key spaces, so the same property name may appear in
    ''' both registries without conflict.
    ''' </summary>
    Private ReadOnly internalManagers As New Dictionary(Of String, BaseManager(Of T))
#End Region

#Region "Ctor"
    Protected Sub New(ds As T)
        If ds Is Nothing Then Throw New ArgumentNullException(NameOf(ds))
        _DS = ds
        ' Init runs before the subscriptions below exist and before a subclass constructor body
        ' runs, so data-set events it triggers are not forwarded, and an override cannot rely on
        ' fields the subclass sets in its own constructor.
        Init()
        WeakEventManager(Of T, PropertyChangingEventArgs).AddHandler(_DS, "PropertyChanging", AddressOf Ds_PropertyChanging)
        ' An empty property name subscribes to every property of the data set; the weak managers
        ' keep the data set's handler lists from holding this manager alive.
        PropertyChangedEventManager.AddHandler(_DS, AddressOf Ds_PropertyChanged, String.Empty)
        WeakEventManager(Of T, ConnectionStringEventArgs).AddHandler(_DS, "ConnectionStringChanging", AddressOf Ds_ConnectionStringChanging)
        WeakEventManager(Of T, ConnectionStringEventArgs).AddHandler(_DS, "ConnectionStringChanged", AddressOf Ds_ConnectionStringChanged)
        ' When the data set reports it was destroyed, the collection registry is cleared; see
        ' Ds_DSDestroyed.
        WeakEventManager(Of T, EventArgs).AddHandler(_DS, "DSDestroyed", AddressOf Ds_DSDestroyed)
    End Sub
#End Region

#Region "Private Methods"
    Private Sub Ds_PropertyChanging(sender As Object, e As PropertyChangingEventArgs)
        OnPropertyChanging(e.PropertyName)
    End Sub

    Private Sub Ds_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Forwarded names reach OnPropertyChanged, so a data-set change named HasChanges also
        ' raises HasChangesChanged, carrying this manager's own flag rather than the data set's.
        OnPropertyChanged(e.PropertyName)
    End Sub

    Private Sub Ds_ConnectionStringChanging(sender As Object, e As ConnectionStringEventArgs)
        OnConnectionStringChanging(e)
    End Sub

    Private Sub Ds_ConnectionStringChanged(sender As Object, e As ConnectionStringEventArgs)
        OnConnectionStringChanged(e)
    End Sub

    Private Sub Ds_DSDestroyed(sender As Object, e As EventArgs)
        ' Uses the default of ResetCollections, so PropertyChanging and PropertyChanged fire for
        ' each collection name removed.
        ResetCollections()
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property DS As T
        Get
            Return _DS
        End Get
    End Property

    Public ReadOnly Property ProviderName As ProviderName
        Get
            Return DS.ProviderName
        End Get
    End Property

    Public ReadOnly Property ConnectionString As String
        Get
            Return DS.ConnectionString
        End Get
    End Property
#End Region

#Region "Methods"

#Region "Init"
    ''' <summary>
    ''' Empty hook for derived setup; it is called once from the constructor.
    ''' </summary>
    Protected Overridable Sub Init()
    End Sub
#End Region

#Region "Connection"
    Public Function SetConnection(provider As ProviderName, connString As String, dbMigOptions As DBMigrationOptions) As Boolean
        Return DS.SetConnection(provider, connString, dbMigOptions)
    End Function
#End Region

#Region "Manage DataTables"
    Public Sub ClearAllDataTables(Optional force As Boolean = False)
        If DS IsNot Nothing Then
            DS.ClearAllDataTables(force)
        End If
    End Sub
#End Region

#Region "Set/Get Child Managers"
    ''' <summary>
    ''' PropertyChanging is raised first and PropertyChanged always follows in the Finally block,
    ''' even when the same instance is set again or Nothing is passed for an absent key, so
    ''' listeners always see a matched pair.
    ''' </summary>
    Protected Sub SetManager(Of TManager As BaseManager(Of T))(propertyName As String, manager As TManager)
        If String.IsNullOrWhiteSpace(propertyName) Then
            Throw New ArgumentNullException(NameOf(propertyName))
        End If
        OnPropertyChanging(propertyName)
        Try
            If manager Is Nothing Then
                If internalManagers.ContainsKey(propertyName) Then
                    ' Told not to raise PropertyChanged itself, because the Finally block below
                    ' raises it exactly once.
                    RemoveManager(propertyName, False)
                End If
                Exit Sub
            End If

            If internalManagers.ContainsKey(propertyName) Then
                Dim currentManager = internalManagers(propertyName)
                ' A different instance causes the old manager to be unsubscribed and disposed, so
                ' callers must not keep using it; setting the same instance again exits without
                ' subscribing a second handler.
                If Not Object.Equals(manager, currentManager) Then
                    DisposeManager(currentManager)
                Else
                    Exit Sub
                End If
                internalManagers(propertyName) = manager
            Else
                internalManagers.Add(propertyName, manager)
            End If
            If manager IsNot Nothing Then
                ' Subscribing does not read the child's current HasChanges, so a child that
                ' already has changes affects this flag only once it next raises
                ' HasChangesChanged.
                Dim hcManager = TryCast(manager, INotifyHasChanges)
                If hcManager IsNot Nothing Then
                    AddHandlerInternal(hcManager)
                End If
            End If
        Finally
            OnPropertyChanged(propertyName)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the name is absent or the stored manager is not a TManager; an
    ''' IDataTableObject manager has LoadData called on every read, before the type check.
    ''' </summary>
    Protected Function GetManager(Of TManager As BaseManager(Of T))(propertyName As String) As TManager
        If String.IsNullOrWhiteSpace(propertyName) Then
            Throw New ArgumentNullException(NameOf(propertyName))
        End If

        If Not internalManagers.ContainsKey(propertyName) Then
            Return Nothing
        End If

        Dim manager = internalManagers(propertyName)
        Dim dtManager = TryCast(manager, IDataTableObject)
        If dtManager IsNot Nothing Then
            dtManager.LoadData()
        End If
        Return TryCast(manager, TManager)
    End Function

    ''' <summary>
    ''' Handlers are removed before Dispose so events the child raises while disposing no longer
    ''' reach this manager.
    ''' </summary>
    Private Sub DisposeManager(Of TManager As BaseManager(Of T))(manager As TManager)
        If manager IsNot Nothing Then
            Dim hcManager = TryCast(manager, INotifyHasChanges)
            If hcManager IsNot Nothing Then
                RemoveHandlerInternal(hcManager)
            End If
            Dim idsp = TryCast(manager, IDisposable)
            If idsp IsNot Nothing Then
                idsp.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Disposes and forgets the named manager, then re-evaluates HasChanges so a removed child that
    ''' had changes no longer holds the flag true; raiseChangedEvent controls only PropertyChanged
    ''' here.
    ''' </summary>
    Protected Sub RemoveManager(propertyName As String, raiseChangedEvent As Boolean)
        If String.IsNullOrWhiteSpace(propertyName) Then
            Throw New ArgumentNullException(NameOf(propertyName))
        End If

        If internalManagers.ContainsKey(propertyName) Then
            DisposeManager(internalManagers(propertyName))
            internalManagers(propertyName) = Nothing
            internalManagers.Remove(propertyName)
        End If
        ' Runs even when the name was not registered, so a call with an unknown name still
        ' re-checks the flag.
        TrySetNoHasChanges()
        If raiseChangedEvent Then
            OnPropertyChanged(propertyName)
        End If
    End Sub

    Public Sub ResetManagers(Optional raiseChangedEvent As Boolean = True)
        If internalManagers.Count = 0 Then
            Exit Sub
        End If

        ' Walks positions from last to first because each RemoveManager shrinks the dictionary;
        ' the guard skips a position that no longer exists if the registry shrank by more than
        ' one. Example: three keys give i = 2, 1, 0, each removing the key at that position.
        For i = internalManagers.Count - 1 To 0 Step -1
            If i < internalManagers.Count Then
                Dim [property] = internalManagers.Keys.ElementAtOrDefault(i)
                RemoveManager([property], raiseChangedEvent)
            End If
        Next
    End Sub
#End Region

#Region "Set/Get Child Collections"
    ''' <summary>
    ''' Mirrors SetManager for collections, and also registers a newly stored collection with
    ''' RefCollectionUpdater under its property name; a replaced collection is unsubscribed,
    ''' unregistered and disposed.
    ''' </summary>
    Protected Sub SetCollection(propertyName As String, collection As IEnumerable)
        If String.IsNullOrWhiteSpace(propertyName) Then
            Throw New ArgumentNullException(NameOf(propertyName))
        End If
        OnPropertyChanging(propertyName)
        Try
            If collection Is Nothing Then
                If internalCollections.ContainsKey(propertyName) Then
                    RemoveCollection(propertyName, False)
                End If
                Exit Sub
            End If

            If internalCollections.ContainsKey(propertyName) Then
                Dim currentCollection = internalCollections(propertyName)
                If Not Object.Equals(collection, currentCollection) Then
                    DisposeCollection(currentCollection)
                Else
                    Exit Sub
                End If
                internalCollections(propertyName) = collection
            Else
                internalCollections.Add(propertyName, collection)
            End If

            Dim hcCollection = TryCast(collection, INotifyHasChanges)
            If hcCollection IsNot Nothing Then
                AddHandlerInternal(hcCollection)
            End If

            ' Reached only for a newly stored instance, because setting the same instance again
            ' exits before this point.
            RefCollectionUpdater.RefCollectionRegister(collection, propertyName)
        Finally
            OnPropertyChanged(propertyName)
        End Try
    End Sub

    ''' <summary>
    ''' Typed form of GetCollection: Nothing when the name is absent or the collection is no
    ''' TCollection.
    ''' </summary>
    Protected Function GetCollection(Of TCollection As {Class, IEnumerable})(propertyName As String) As TCollection
        Return TryCast(GetCollection(propertyName), TCollection)
    End Function

    ''' <summary>
    ''' A stored IDataTableObject that reports IsDisposed yields Nothing while its entry stays in
    ''' the registry; otherwise LoadData runs on every read before the collection is returned.
    ''' </summary>
    Protected Function GetCollection(propertyName As String) As IEnumerable
        If String.IsNullOrWhiteSpace(propertyName) Then
            Throw New ArgumentNullException(NameOf(propertyName))
        End If

        If Not internalCollections.ContainsKey(propertyName) Then
            Return Nothing
        End If

        Dim collection = internalCollections(propertyName)
        Dim dtCollection = TryCast(collection, IDataTableObject)
        If dtCollection IsNot Nothing Then
            If dtCollection.IsDisposed Then
                Return Nothing
            Else
                dtCollection.LoadData()
            End If
        End If
        Return collection
    End Function

    ''' <summary>
    ''' Order matters: the handlers are removed and the collection is unregistered before Dispose,
    ''' so any events raised during disposal are not handled here.
    ''' </summary>
    Private Sub DisposeCollection(collection As IEnumerable)
        If collection Is Nothing Then
            Exit Sub
        End If
        Dim hcRecMan = TryCast(collection, INotifyHasChanges)
        If hcRecMan IsNot Nothing Then
            RemoveHandlerInternal(hcRecMan)
        End If
        RefCollectionUpdater.RefCollectionUnregister(collection)
        Dim idsp = TryCast(collection, IDisposable)
        If idsp IsNot Nothing Then
            idsp.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Unsubscribes and unregisters the collection but does not dispose it; only replacement
    ''' through SetCollection disposes a stored collection.
    ''' </summary>
    Protected Sub RemoveCollection(propertyName As String, raiseChangedEvent As Boolean)
        If String.IsNullOrWhiteSpace(propertyName) Then
            Throw New ArgumentNullException(NameOf(propertyName))
        End If

        ' Here raiseChangedEvent governs both PropertyChanging and PropertyChanged.
        If raiseChangedEvent Then
            OnPropertyChanging(propertyName)
        End If
        If internalCollections.ContainsKey(propertyName) Then
            Dim hcRecMan = TryCast(internalCollections(propertyName), INotifyHasChanges)
            If hcRecMan IsNot Nothing Then
                RemoveHandlerInternal(hcRecMan)
            End If

            RefCollectionUpdater.RefCollectionUnregister(internalCollections(propertyName))
            internalCollections(propertyName) = Nothing
            internalCollections.Remove(propertyName)
        End If
        ' Re-evaluated after removal, so the removed collection's pending changes no longer count
        ' toward HasChanges.
        TrySetNoHasChanges()
        If raiseChangedEvent Then
            OnPropertyChanged(propertyName)
        End If
    End Sub

    Public Sub ResetCollections(Optional raiseChangedEvent As Boolean = True)
        If internalCollections.Count = 0 Then
            Exit Sub
        End If

        ' Same descending position walk as ResetManagers, since each RemoveCollection shrinks the
        ' dictionary.
        For i = internalCollections.Count - 1 To 0 Step -1
            If i < internalCollections.Count Then
                Dim [property] = internalCollections.Keys.ElementAtOrDefault(i)
                RemoveCollection([property], raiseChangedEvent)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears only the collections of each direct child manager and then this manager's own;
    ''' managers held by the children are not visited.
    ''' </summary>
    Public Sub ResetCollectionsInAllMngs(Optional raiseChangedEvent As Boolean = True)
        For Each item In internalManagers
            item.Value.ResetCollections(raiseChangedEvent)
        Next
        ResetCollections(raiseChangedEvent)
    End Sub

    ''' <summary>
    ''' Asks each stored collection that implements IRefCollectionUpdater to requery under its
    ''' property name; other collections are skipped.
    ''' </summary>
    Public Sub TryRequeryCollections(Optional force As Boolean = False)
        If internalCollections.Count = 0 Then
            Exit Sub
        End If
        For i = internalCollections.Count - 1 To 0 Step -1
            If i < internalCollections.Count Then
                Dim [property] = internalCollections.Keys.ElementAtOrDefault(i)
                ' Keys and Values are read at the same position, which relies on the dictionary
                ' enumerating both in the same order.
                Dim collection = TryCast(internalCollections.Values.ElementAtOrDefault(i), IRefCollectionUpdater)
                If collection IsNot Nothing Then
                    collection.CallRequery([property], True, force)
                End If
            End If
        Next
    End Sub

#End Region

#Region "RelCollection Changed event sub"
    ''' <summary>
    ''' Maps the sender back to its property name by scanning the registry; only IDataTableObject
    ''' senders are re-raised, and if one instance is stored under two names the first name found
    ''' wins.
    ''' </summary>
    Private Sub RelCollection_Changed(sender As Object, e As NotifyCollectionChangedEventArgs)
        Dim recMan = TryCast(sender, IDataTableObject)
        If recMan IsNot Nothing AndAlso internalCollections.ContainsValue(recMan) Then
            For Each item In internalCollections
                If Object.Equals(item.Value, recMan) Then
                    OnRelCollectionChanged(item.Key, e)
                    Exit Sub
                End If
            Next
        End If
    End Sub
#End Region

#Region "AddHandlerInternal / RemoveHandlerInternal"

    ''' <summary>
    ''' Weak subscriptions, so a child outliving this manager does not keep it alive; the
    ''' collection-changed relay is attached only to children that also raise collection changes.
    ''' </summary>
    Private Sub AddHandlerInternal(value As INotifyHasChanges)
        If value IsNot Nothing Then
            HasChangesEventManager.AddHandler(value, AddressOf HasChanges_Changed)
            If TypeOf value Is INotifyCollectionChanged Then
                CollectionChangedEventManager.AddHandler(DirectCast(value, INotifyCollectionChanged), AddressOf RelCollection_Changed)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the same handler methods that AddHandlerInternal added, and must be called before a
    ''' child is dropped so stale events stop arriving.
    ''' </summary>
    Private Sub RemoveHandlerInternal(value As INotifyHasChanges)
        If value IsNot Nothing Then
            HasChangesEventManager.RemoveHandler(value, AddressOf HasChanges_Changed)
            If TypeOf value Is INotifyCollectionChanged Then
                CollectionChangedEventManager.RemoveHandler(DirectCast(value, INotifyCollectionChanged), AddressOf RelCollection_Changed)
            End If
        End If
    End Sub
#End Region

#Region "HasChangesChanged"
    ''' <summary>
    ''' One child with changes sets the flag at once, but clearing needs every child clean. Example:
    ''' A and B both changed; when A reports false, B still has changes and the flag stays true;
    ''' when B reports false, the flag clears.
    ''' </summary>
    Private Sub HasChanges_Changed(sender As Object, e As HasChangesEventArgs)
        If e.HasChanges Then
            SetHasChanges()
        Else
            TrySetNoHasChanges()
        End If
    End Sub
#End Region

#End Region

#Region "Events"

#Region "ConnectionStringChanging"
    Protected Overridable Sub OnConnectionStringChanging(e As ConnectionStringEventArgs)
        ' The manager, not the data set, is passed as sender, so subscribers see this manager as
        ' the source.
        RaiseEventHelper.SafeRaiseEvent(Sub()
                                            RaiseEvent ConnectionStringChanging(Me, e)
                                        End Sub)
    End Sub

    Public Event ConnectionStringChanging As ConnectionStringEventHandler
#End Region

#Region "ConnectionStringChanged"
    Protected Overridable Sub OnConnectionStringChanged(e As ConnectionStringEventArgs)
        RaiseEventHelper.SafeRaiseEvent(Sub()
                                            RaiseEvent ConnectionStringChanged(Me, e)
                                        End Sub)
    End Sub

    Public Event ConnectionStringChanged As ConnectionStringEventHandler
#End Region

#Region "RelCollectionChanged"
    Protected Overridable Sub OnRelCollectionChanged(propertyName As String, notifyCollectionChangedEventArgs As NotifyCollectionChangedEventArgs)
        RaiseEventHelper.SafeRaiseEvent(Sub()
                                            ' Wraps the collection's own event args together with
                                            ' the property name under which the collection is
                                            ' stored.
                                            RaiseEvent RelCollectionChanged(Me, New RelCollectionChangedEventArgs(propertyName, notifyCollectionChangedEventArgs))
                                        End Sub)
    End Sub

    Public Event RelCollectionChanged As RelCollectionChangedEventHandler
#End Region

#Region "HasChanges"
    Public ReadOnly Property HasChanges As Boolean Implements INotifyHasChanges.HasChanges
        Get
            Return _hasChanges
        End Get
    End Property

    ''' <summary>
    ''' Reads the HasChanges of direct children only: collections first, then managers. Any child
    ''' still reporting true leaves the flag unchanged; collections that do not implement
    ''' INotifyHasChanges are ignored.
    ''' </summary>
    Private Sub TrySetNoHasChanges()
        Dim hcCollections As Boolean = False
        If internalCollections.Count > 0 Then
            For Each item In internalCollections
                Dim hcCollection = TryCast(item.Value, INotifyHasChanges)
                If hcCollection IsNot Nothing AndAlso hcCollection.HasChanges Then
                    hcCollections = True
                    Exit For
                End If
            Next
        End If
        If hcCollections Then Exit Sub

        Dim hcManagers As Boolean = False
        If internalManagers.Count > 0 Then
            For Each item In internalManagers
                Dim hcManager As INotifyHasChanges = item.Value
                If hcManager IsNot Nothing AndAlso hcManager.HasChanges Then
                    hcManagers = True
                    Exit For
                End If
            Next
        End If
        If hcManagers Then Exit Sub

        SetNoHasChanges()
    End Sub

    ''' <summary>
    ''' Reachable from outside only through INotifyHasChanges; it clears this manager's flag without
    ''' touching children, and exits early so no events fire when nothing changes.
    ''' </summary>
    Private Sub SetNoHasChanges() Implements INotifyHasChanges.SetNoHasChanges
        If _hasChanges = False Then Exit Sub
        OnPropertyChanging(NameOf(INotifyHasChanges.HasChanges))
        _hasChanges = False
        OnPropertyChanged(NameOf(INotifyHasChanges.HasChanges))
    End Sub

    ''' <summary>
    ''' Exits early when already true, so repeated child notifications raise no further events.
    ''' </summary>
    Private Sub SetHasChanges() Implements INotifyHasChanges.SetHasChanges
        If _hasChanges = True Then Exit Sub
        OnPropertyChanging(NameOf(INotifyHasChanges.HasChanges))
        _hasChanges = True
        OnPropertyChanged(NameOf(INotifyHasChanges.HasChanges))
    End Sub

    ''' <summary>
    ''' Not called directly by SetHasChanges; OnPropertyChanged invokes it for the HasChanges name,
    ''' after the field has been updated and before PropertyChanged.
    ''' </summary>
    Protected Overridable Sub OnHasChangesChanged(hasChanges As Boolean)
        RaiseEventHelper.SafeRaiseEvent(Sub()
                                            RaiseEvent HasChangesChanged(Me, New HasChangesEventArgs(hasChanges))
                                        End Sub)
    End Sub

    Public Event HasChangesChanged As HasChangesEventHandler Implements INotifyHasChanges.HasChangesChanged
#End Region

#Region "PropertyChanged"
    ''' <summary>
    ''' An override that skips the base call also suppresses HasChangesChanged, because that event
    ''' is raised only here for the HasChanges name.
    ''' </summary>
    Protected Overridable Overloads Sub OnPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = Nothing)
        If propertyName = NameOf(HasChanges) Then
            OnHasChangesChanged(_hasChanges)
        End If
        RaiseEventHelper.SafeRaiseEvent(Sub()
                                            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                                        End Sub)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "PropertyChanging"
    Protected Overridable Overloads Sub OnPropertyChanging(<System.Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = Nothing)
        ' Raised before a value changes, with the manager as sender; SetManager and SetCollection
        ' call it with the child's property name.
        RaiseEventHelper.SafeRaiseEvent(Sub()
                                            RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(propertyName))
                                        End Sub)
    End Sub

    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging
#End Region

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Lets derived classes check whether Dispose has already run.
    ''' </summary>
    <Browsable(False), [ReadOnly](True), EditorBrowsable(EditorBrowsableState.Never)>
    Protected ReadOnly Property IsDisposed As Boolean
        Get
            Return disposedValue
        End Get
    End Property
    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Releases the unmanaged resources used by the manager and optionally releases the managed resources.
    ''' </summary>
    ''' <param name="disposing">true to release both managed and unmanaged resources; false to release only unmanaged resources.</param>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' On the first call with disposing True, child managers are disposed and collections
        ' unregistered without raising property events, then the data-set subscriptions are
        ' dropped; the data set itself is not disposed here.
        If Not Me.disposedValue Then
            If disposing Then
                ResetManagers(False)
                ResetCollections(False)
                If _DS IsNot Nothing Then
                    WeakEventManager(Of T, PropertyChangingEventArgs).RemoveHandler(_DS, "PropertyChanging", AddressOf Ds_PropertyChanging)
                    PropertyChangedEventManager.RemoveHandler(_DS, AddressOf Ds_PropertyChanged, String.Empty)
                    WeakEventManager(Of T, ConnectionStringEventArgs).RemoveHandler(_DS, "ConnectionStringChanging", AddressOf Ds_ConnectionStringChanging)
                    WeakEventManager(Of T, ConnectionStringEventArgs).RemoveHandler(_DS, "ConnectionStringChanged", AddressOf Ds_ConnectionStringChanged)
                End If
            End If
        End If
        ' Set even when disposing is False, so later calls do nothing.
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Releases all resources used by the manager.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
