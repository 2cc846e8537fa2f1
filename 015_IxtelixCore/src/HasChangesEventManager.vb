Imports System.Windows
Imports System.ComponentModel

''' <summary>
''' Immutable arguments carrying the new HasChanges state of the sender.
''' </summary>
Public Class HasChangesEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Gets a value indicating whether this instance has changes.
    ''' </summary>
    ''' <value>
    '''   <c>true</c> if this instance has changes; otherwise, <c>false</c>.
    ''' </value>
    Public ReadOnly Property HasChanges() As Boolean
        Get
            Return _hasChanges
        End Get
    End Property

    ''' <summary>
    ''' Internal HasChanged variable
    ''' </summary>
    Private ReadOnly _hasChanges As Boolean

    Public Sub New(ByVal hasChanges As Boolean)
        _hasChanges = hasChanges
    End Sub
End Class
''' <summary>
''' Built on WeakEventManager so listeners added through AddHandler are not kept alive by the
''' source's event.
''' </summary>
Public Class HasChangesEventManager
    Inherits WeakEventManager

    ''' <summary>
    ''' Private so the only instance is the one CurrentManager creates and registers.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Adds the handler.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="handler">The handler.</param>
    Public Shared Sub [AddHandler](source As INotifyHasChanges, handler As EventHandler(Of HasChangesEventArgs))
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If

        If handler Is Nothing Then
            Throw New ArgumentNullException("handler")
        End If

        ' The source and handler were checked above, so a null argument throws here instead of
        ' inside the manager.
        CurrentManager.ProtectedAddHandler(source, handler)
    End Sub

    ''' <summary>
    ''' Removes the handler.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="handler">The handler.</param>
    Public Shared Sub [RemoveHandler](source As INotifyHasChanges, handler As EventHandler(Of HasChangesEventArgs))
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If

        If handler Is Nothing Then
            Throw New ArgumentNullException("handler")
        End If

        CurrentManager.ProtectedRemoveHandler(source, handler)
    End Sub

    ''' <summary>
    ''' Gets the current HasChanges event manager.
    ''' </summary>
    ''' <value>The current HasChanges event manager.</value>
    Private Shared ReadOnly Property CurrentManager() As HasChangesEventManager
        Get
            ' The manager is created lazily on first use and registered under its own type, so
            ' later calls reuse it.
            Dim managerType As Type = GetType(HasChangesEventManager)
            Dim manager As HasChangesEventManager = DirectCast(GetCurrentManager(managerType), HasChangesEventManager)

            If manager Is Nothing Then
                manager = New HasChangesEventManager()
                SetCurrentManager(managerType, manager)
            End If

            Return manager
        End Get
    End Property

    ''' <summary>
    ''' Creates a new <see cref="T:System.Windows.WeakEventManager.ListenerList" /> to be used as the storage for event handlers.
    ''' </summary>
    ''' <returns>A new list of event handlers. The base implementation of this method returns an instance of the <see cref="T:System.Windows.WeakEventManager.ListenerList`1" /> class.</returns>
    Protected Overrides Function NewListenerList() As WeakEventManager.ListenerList
        ' A typed listener list is needed so the EventHandler(Of HasChangesEventArgs) delegates
        ' from ProtectedAddHandler can be stored and invoked.
        Return New WeakEventManager.ListenerList(Of HasChangesEventArgs)()
    End Function

    ''' <summary>
    ''' Starts listening for the event on the given source.
    ''' </summary>
    ''' <param name="source">The source on which to start listening.</param>
    Protected Overrides Sub StartListening(source As Object)
        ' The base calls this when the first listener for a source is added and StopListening when
        ' the last is removed.
        AddHandler DirectCast(source, INotifyHasChanges).HasChangesChanged, AddressOf Me.OnHasChangesEvent
    End Sub

    ''' <summary>
    ''' Stops listening for the event on the given source.
    ''' </summary>
    ''' <param name="source">The source on which to stop listening.</param>
    Protected Overrides Sub StopListening(source As Object)
        RemoveHandler DirectCast(source, INotifyHasChanges).HasChangesChanged, AddressOf Me.OnHasChangesEvent
    End Sub

    ''' <summary>
    ''' Called when the event occures.
    ''' </summary>
    ''' <param name="sender">The notifying object.</param>
    ''' <param name="e">The event arguments.</param>
    Private Sub OnHasChangesEvent(sender As Object, e As HasChangesEventArgs)
        ' Forwards to the listeners that are still alive.
        DeliverEvent(sender, e)
    End Sub

    ' Mono's WindowsBase has no ProtectedAddHandler/ListenerList(Of T) and leaves GetCurrentManager,
    ' SetCurrentManager and ListenerList unimplemented, so the manager keeps its listeners itself:
    ' per source the handler's method and a weak reference to its target.
    Private Shared s_manager As HasChangesEventManager
    Private ReadOnly sources As New Runtime.CompilerServices.ConditionalWeakTable(Of Object, List(Of KeyValuePair(Of WeakReference, Reflection.MethodInfo)))

    Private Shared Shadows Function GetCurrentManager(managerType As Type) As WeakEventManager
        Return s_manager
    End Function

    Private Shared Shadows Sub SetCurrentManager(managerType As Type, manager As WeakEventManager)
        s_manager = DirectCast(manager, HasChangesEventManager)
    End Sub

    Private Shadows Sub ProtectedAddHandler(source As Object, handler As [Delegate])
        SyncLock sources
            Dim list As List(Of KeyValuePair(Of WeakReference, Reflection.MethodInfo)) = Nothing
            If Not sources.TryGetValue(source, list) Then
                list = New List(Of KeyValuePair(Of WeakReference, Reflection.MethodInfo))
                sources.Add(source, list)
                StartListening(source)
            End If
            list.Add(New KeyValuePair(Of WeakReference, Reflection.MethodInfo)(New WeakReference(handler.Target), handler.Method))
        End SyncLock
    End Sub

    Private Shadows Sub ProtectedRemoveHandler(source As Object, handler As [Delegate])
        SyncLock sources
            Dim list As List(Of KeyValuePair(Of WeakReference, Reflection.MethodInfo)) = Nothing
            If Not sources.TryGetValue(source, list) Then Return
            list.RemoveAll(Function(itm) itm.Key.Target Is handler.Target AndAlso itm.Value.Equals(handler.Method))
            If list.Count = 0 Then
                sources.Remove(source)
                StopListening(source)
            End If
        End SyncLock
    End Sub

    Private Shadows Sub DeliverEvent(sender As Object, e As EventArgs)
        Dim list As List(Of KeyValuePair(Of WeakReference, Reflection.MethodInfo)) = Nothing
        SyncLock sources
            If Not sources.TryGetValue(sender, list) Then Return
            ' Listeners whose target is gone are dropped; static handlers have no target.
            list.RemoveAll(Function(itm) itm.Key.Target Is Nothing AndAlso Not itm.Value.IsStatic)
            list = list.ToList()
        End SyncLock
        For Each itm In list
            Dim target = itm.Key.Target
            If target IsNot Nothing OrElse itm.Value.IsStatic Then
                DirectCast([Delegate].CreateDelegate(GetType(EventHandler(Of HasChangesEventArgs)), target, itm.Value), EventHandler(Of HasChangesEventArgs))(sender, DirectCast(e, HasChangesEventArgs))
            End If
        Next
    End Sub
End Class
