' Manages the objects a source object exposes through properties, stored in a dictionary keyed by
' property name. SetRefObj and RemoveRefObj bracket each change with the source's
' OnPropertyChanging and OnPropertyChanged. They also subscribe to or unsubscribe from the stored
' object's notifications and register data-table objects with RefCollectionUpdater. Those
' notifications flow back to the source as SetHasChanges, TrySetNoHasChanges or
' OnRelCollectionChanged. Disposing the helper removes the stored objects and disposes those that
' are disposable.
Imports Ixtelix.Core
Imports System.Collections.Specialized
Imports System.Collections.Generic
Friend NotInheritable Class RefObjHelper(Of TSource As IRefObjHelper, TRefObj)
    Implements IDisposable

    #Region "Inner Fields"
    Private disposedValue As Boolean
    Private ReadOnly srcObj As TSource
    Private ReadOnly internalRefObjs As New Dictionary(Of String, TRefObj)
    #End Region

    #Region "Ctor"
    Public Sub New(source As TSource)
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If

        srcObj = source
    End Sub
    #End Region

    #Region "Inner Properties"
    ''' <summary>
    ''' Returns the live dictionary itself. Entries changed through it skip the handler,
    ''' registration and dispose steps that SetRefObj and RemoveRefObj perform.
    ''' </summary>
    Friend ReadOnly Property RefObjList As Dictionary(Of String, TRefObj)
        Get
            Return internalRefObjs
        End Get
    End Property
    #End Region

    #Region "Inner Functions"
    ''' <summary>
    ''' Passing Nothing removes any existing entry. A different object replaces the old one and
    ''' disposes it, while the same object is first unsubscribed so the subscription below is not
    ''' doubled. OnPropertyChanged is raised in Finally, so it follows OnPropertyChanging even if a
    ''' step throws.
    ''' </summary>
    Friend Sub SetRefObj(propertyName As String, refObj As TRefObj)
        If String.IsNullOrWhiteSpace(propertyName) Then
            Throw New ArgumentNullException("propertyName")
        End If

        srcObj.OnPropertyChanging(propertyName)
        Try
            If refObj Is Nothing Then
                If internalRefObjs.ContainsKey(propertyName) Then
                    ' False here because this method already raises the changing and changed
                    ' notices itself.
                    RemoveRefObj(propertyName, False)
                End If
            Else
                If internalRefObjs.ContainsKey(propertyName) Then
                    Dim oldRefObj = internalRefObjs.Item(propertyName)

                    If Not Object.Equals(refObj, oldRefObj) Then
                        DisposeRefObj(oldRefObj)
                    Else
                        RemoveHandlerInternal(TryCast(CObj(oldRefObj), INotifyHasChanges))
                    End If

                    internalRefObjs(propertyName) = refObj
                Else
                    internalRefObjs.Add(propertyName,
                                        refObj)
                End If

                Dim obj = TryCast(CObj(refObj), INotifyHasChanges)

                If obj IsNot Nothing Then
                    AddHandlerInternal(obj)
                End If

                If TypeOf refObj Is IDataTableObject Then
                    ' Only data-table objects take part in the refresh-after-save mechanism; they
                    ' are registered under the same property name as the dictionary key.
                    RefCollectionUpdater.RefCollectionRegister(DirectCast(refObj, IEnumerable), propertyName)
                End If
            End If
        Finally
            srcObj.OnPropertyChanged(propertyName)
        End Try
    End Sub

    ''' <summary>
    ''' Unknown names and disposed data-table objects yield Nothing. Otherwise LoadData is called on
    ''' every read before the object is returned.
    ''' </summary>
    Friend Function GetRefObj(propertyName As String) As TRefObj
        If String.IsNullOrWhiteSpace(propertyName) Then
            Throw New ArgumentNullException("propertyName")
        End If

        If Not internalRefObjs.ContainsKey(propertyName) Then
            Return Nothing
        Else
            Dim refObj = internalRefObjs(propertyName)
            Dim dtObj = TryCast(CObj(refObj), IDataTableObject)

            If dtObj IsNot Nothing Then
                If dtObj.IsDisposed Then
                    Return Nothing
                End If

                dtObj.LoadData()
            End If

            Return refObj
        End If
    End Function

    ''' <summary>
    ''' Unregisters from the save registry and drops both subscriptions before Dispose runs.
    ''' </summary>
    Private Sub DisposeRefObj(refObj As TRefObj)
        If refObj Is Nothing Then
            Exit Sub
        Else
            If TypeOf refObj Is IDataTableObject Then
                RefCollectionUpdater.RefCollectionUnregister(DirectCast(refObj, IDataTableObject))
            End If

            Dim hcRefObj = TryCast(CObj(refObj), INotifyHasChanges)

            If hcRefObj IsNot Nothing Then
                RemoveHandlerInternal(hcRefObj)
            End If

            Dim disp = TryCast(CObj(refObj), IDisposable)

            If disp IsNot Nothing Then
                disp.Dispose()
            End If
        End If
    End Sub

    Friend Sub RemoveRefObj(propertyName As String, raiseChangedEvent As Boolean)
        If String.IsNullOrWhiteSpace(propertyName) Then
            Throw New ArgumentNullException("propertyName")
        End If

        If raiseChangedEvent Then
            srcObj.OnPropertyChanging(propertyName)
        End If

        If internalRefObjs.ContainsKey(propertyName) Then
            DisposeRefObj(internalRefObjs(propertyName))
            internalRefObjs(propertyName) = Nothing
            internalRefObjs.Remove(propertyName)
        End If

        ' Runs even when the name was absent, so dropping the last object with unsaved changes
        ' lets the source clear its own flag.
        TrySetNoHasChanges()

        If raiseChangedEvent Then
            srcObj.OnPropertyChanged(propertyName)
        End If
    End Sub

    Friend Sub ResetRefObjs(Optional raiseChangedEvent As Boolean = True)
        If internalRefObjs.Count = 0 Then
            Exit Sub
        End If

        ' Counts down and rechecks the bound because each RemoveRefObj shrinks the dictionary.
        ' With three entries, the keys at positions 2, 1 and 0 are removed in turn.
        For cnt As Integer = internalRefObjs.Count - 1 To 0 Step -1
            If cnt < internalRefObjs.Count Then
                Dim propertyName = internalRefObjs.Keys(cnt)
                RemoveRefObj(propertyName, raiseChangedEvent)
            End If
        Next
    End Sub

    Friend Sub TryRequeryRefObjs(Optional force As Boolean = False)
        If internalRefObjs.Count = 0 Then
            Exit Sub
        End If

        For cnt As Integer = internalRefObjs.Count - 1 To 0 Step -1
            If cnt < internalRefObjs.Count Then
                Dim propertyName = internalRefObjs.Keys(cnt)
                ' Keys and values are read at the same position, so each collection is requeried
                ' under its own property name. The force value is passed through unchanged.
                Dim col = TryCast(CObj(internalRefObjs.Values()(cnt)), IRefCollectionUpdater)

                If col IsNot Nothing Then
                    col.CallRequery(propertyName, True, force)
                End If
            End If
        Next
    End Sub
    #End Region

    #Region "Private Functions"
    ''' <summary>
    ''' Subscribes to HasChanges for every value, and to collection changes for values that also
    ''' report them. RemoveHandlerInternal mirrors this exactly.
    ''' </summary>
    Private Sub AddHandlerInternal(value As INotifyHasChanges)
        If value Is Nothing Then
            Exit Sub
        End If

        HasChangesEventManager.AddHandler(value, AddressOf HasChanges_Changed)

        ' Required to Detect Changes in RelList
        If TypeOf value Is INotifyCollectionChanged Then
            CollectionChangedEventManager.AddHandler(DirectCast(value, INotifyCollectionChanged), AddressOf RelCollection_Changed)
        End If
    End Sub

    Private Sub RemoveHandlerInternal(value As INotifyHasChanges)
        If value Is Nothing Then
            Exit Sub
        End If

        HasChangesEventManager.RemoveHandler(value, AddressOf HasChanges_Changed)

        ' Required to Detect Changes in RelList
        If TypeOf value Is INotifyCollectionChanged Then
            CollectionChangedEventManager.RemoveHandler(DirectCast(value, INotifyCollectionChanged), AddressOf RelCollection_Changed)
        End If
    End Sub

    ''' <summary>
    ''' Forwards a collection change from a stored data-table object to the source under the first
    ''' property name holding that object. Senders not stored here are ignored.
    ''' </summary>
    Private Sub RelCollection_Changed(sender As Object, e As NotifyCollectionChangedEventArgs)
        If TypeOf sender Is IDataTableObject AndAlso TypeOf sender Is TRefObj Then
            Dim srcItm = CType(sender, TRefObj)

            If srcItm Is Nothing OrElse Not internalRefObjs.ContainsValue(srcItm) Then
                Exit Sub
            Else
                For Each itm In internalRefObjs
                    If Object.Equals(itm.Value, srcItm) Then
                        srcObj.OnRelCollectionChanged(itm.Key, e)
                        Exit Sub
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub HasChanges_Changed(sender As Object, e As HasChangesEventArgs)
        ' A change sets the source flag at once. Clearing goes through TrySetNoHasChanges, which
        ' keeps the flag while any other stored object still has changes.
        If e.HasChanges Then
            srcObj.SetHasChanges()
        Else
            TrySetNoHasChanges()
        End If
    End Sub

    Friend Sub TrySetNoHasChanges()
        ' The source is cleared only when no reference object reports HasChanges. Every stored
        ' value that implements INotifyHasChanges is checked here.
        If RefObjList.Count > 0 AndAlso RefObjList.Values.OfType(Of INotifyHasChanges)().Where(Function(itm) itm.HasChanges).Count > 0 Then
            Exit Sub
        End If

        srcObj.TrySetNoHasChanges()
    End Sub

    Private Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Removes and disposes each stored object without raising property notices.
                ' disposedValue makes a second Dispose a no-op.
                ResetRefObjs(False)
                internalRefObjs.Clear()
            End If

            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in der Methode "Dispose(disposing As Boolean)" ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    #End Region
End Class
