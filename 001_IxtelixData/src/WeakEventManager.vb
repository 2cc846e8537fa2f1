Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices

' A stand-in for the weak event managers of WindowsBase that the files of this part call
' (System.Windows.WeakEventManager with its generic form, PropertyChangedEventManager and
' CollectionChangedEventManager): Mono's WindowsBase leaves GetCurrentManager, SetCurrentManager
' and ListenerList unimplemented and has no AddHandler/ProtectedAddHandler. Declared in this
' namespace, the names bind here ahead of the imported framework types. Same contract: the source
' holds the manager's handler, the manager holds each listener only weakly.

''' <summary>
''' Base of the weak event managers of this part. Listeners are kept per source, each as its
''' method and a weak reference to its target; StartListening runs with the first listener of a
''' source and StopListening after the last.
''' </summary>
Public MustInherit Class WeakEventManager

    Private Shared ReadOnly managers As New Dictionary(Of Type, WeakEventManager)
    Private ReadOnly sources As New ConditionalWeakTable(Of Object, ListenerList)

    Protected Shared Function GetCurrentManager(ByVal managerType As Type) As WeakEventManager
        SyncLock managers
            Dim manager As WeakEventManager = Nothing
            managers.TryGetValue(managerType, manager)
            Return manager
        End SyncLock
    End Function

    Protected Shared Sub SetCurrentManager(ByVal managerType As Type, ByVal manager As WeakEventManager)
        SyncLock managers
            managers(managerType) = manager
        End SyncLock
    End Sub

    Protected Overridable Function NewListenerList() As ListenerList
        Return New ListenerList()
    End Function

    Protected MustOverride Sub StartListening(ByVal source As Object)
    Protected MustOverride Sub StopListening(ByVal source As Object)

    Protected Sub ProtectedAddHandler(ByVal source As Object, ByVal handler As [Delegate])
        SyncLock sources
            Dim list As ListenerList = Nothing
            If Not sources.TryGetValue(source, list) Then
                list = NewListenerList()
                sources.Add(source, list)
                StartListening(source)
            End If
            list.Add(handler)
        End SyncLock
    End Sub

    Protected Sub ProtectedRemoveHandler(ByVal source As Object, ByVal handler As [Delegate])
        SyncLock sources
            Dim list As ListenerList = Nothing
            If sources.TryGetValue(source, list) AndAlso list.Remove(handler) AndAlso list.IsEmpty Then
                sources.Remove(source)
                StopListening(source)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Calls the living listeners of the sender; the list is copied first, so a listener may
    ''' add or remove handlers while it runs.
    ''' </summary>
    Protected Sub DeliverEvent(ByVal sender As Object, ByVal args As EventArgs)
        DeliverEvent(sender, sender, args)
    End Sub

    ''' <summary>
    ''' Calls the listeners registered on source, passing sender on to them.
    ''' </summary>
    Protected Sub DeliverEvent(ByVal source As Object, ByVal sender As Object, ByVal args As EventArgs)
        Dim list As ListenerList = Nothing
        SyncLock sources
            If source Is Nothing OrElse Not sources.TryGetValue(source, list) Then Return
        End SyncLock
        list.DeliverEvent(sender, args)
    End Sub

    ''' <summary>
    ''' The listeners of one source.
    ''' </summary>
    Protected Class ListenerList
        Private ReadOnly listeners As New List(Of WeakHandler)

        Friend Sub Add(ByVal handler As [Delegate])
            SyncLock listeners
                listeners.Add(New WeakHandler(handler))
            End SyncLock
        End Sub

        Friend Function Remove(ByVal handler As [Delegate]) As Boolean
            SyncLock listeners
                Return listeners.RemoveAll(Function(itm) itm.Matches(handler) OrElse Not itm.IsAlive) > 0
            End SyncLock
        End Function

        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return listeners.Count = 0
            End Get
        End Property

        Friend Sub DeliverEvent(ByVal sender As Object, ByVal args As EventArgs)
            Dim copy As WeakHandler()
            SyncLock listeners
                listeners.RemoveAll(Function(itm) Not itm.IsAlive)
                copy = listeners.ToArray()
            End SyncLock
            For Each itm In copy
                itm.Invoke(sender, args)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The list for handlers of type EventHandler(Of TEventArgs); listeners are called the same way.
    ''' </summary>
    Protected Class ListenerList(Of TEventArgs As EventArgs)
        Inherits ListenerList
    End Class

End Class

''' <summary>
''' Adds and removes a weak handler on a named event of TEventSource (declared public on that type).
''' </summary>
Friend NotInheritable Class WeakEventManager(Of TEventSource, TEventArgs As EventArgs)

    Private Shared ReadOnly forwarders As New ConditionalWeakTable(Of Object, List(Of Forwarder))

    Public Shared Sub [AddHandler](ByVal source As TEventSource, ByVal eventName As String, ByVal handler As EventHandler(Of TEventArgs))
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If handler Is Nothing Then Throw New ArgumentNullException("handler")
        Dim evt As EventInfo = GetType(TEventSource).GetEvent(eventName)
        If evt Is Nothing Then Throw New ArgumentException(String.Format("Das Ereignis ""{0}"" wurde in ""{1}"" nicht gefunden.", eventName, GetType(TEventSource).Name), "eventName")
        Dim fwd As New Forwarder(eventName, handler)
        fwd.Subscription = [Delegate].CreateDelegate(evt.EventHandlerType, fwd, GetType(Forwarder).GetMethod("OnEvent"))
        evt.AddEventHandler(source, fwd.Subscription)
        SyncLock forwarders
            forwarders.GetOrCreateValue(source).Add(fwd)
        End SyncLock
    End Sub

    Public Shared Sub [RemoveHandler](ByVal source As TEventSource, ByVal eventName As String, ByVal handler As EventHandler(Of TEventArgs))
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If handler Is Nothing Then Throw New ArgumentNullException("handler")
        Dim list As List(Of Forwarder) = Nothing
        SyncLock forwarders
            If Not forwarders.TryGetValue(source, list) Then Return
        End SyncLock
        Dim evt As EventInfo = GetType(TEventSource).GetEvent(eventName)
        For Each fwd In list.Where(Function(itm) itm.EventName = eventName AndAlso (itm.Listener.Matches(handler) OrElse Not itm.Listener.IsAlive)).ToList()
            evt.RemoveEventHandler(source, fwd.Subscription)
            list.Remove(fwd)
        Next
    End Sub

    ''' <summary>
    ''' The handler the source holds; it calls the listener while that is alive.
    ''' </summary>
    Private NotInheritable Class Forwarder
        Friend ReadOnly EventName As String
        Friend ReadOnly Listener As WeakHandler
        Friend Subscription As [Delegate]

        Friend Sub New(ByVal eventName As String, ByVal handler As [Delegate])
            Me.EventName = eventName
            Listener = New WeakHandler(handler)
        End Sub

        Public Sub OnEvent(ByVal sender As Object, ByVal e As TEventArgs)
            Listener.Invoke(sender, e)
        End Sub
    End Class

End Class

''' <summary>
''' PropertyChanged of a source, held weakly. An empty property name stands for all properties,
''' which is the only form called here.
''' </summary>
Friend NotInheritable Class PropertyChangedEventManager

    Private Sub New()
    End Sub

    Public Shared Sub [AddHandler](ByVal source As INotifyPropertyChanged, ByVal handler As EventHandler(Of PropertyChangedEventArgs), ByVal propertyName As String)
        WeakEventManager(Of INotifyPropertyChanged, PropertyChangedEventArgs).AddHandler(source, "PropertyChanged", handler)
    End Sub

    Public Shared Sub [RemoveHandler](ByVal source As INotifyPropertyChanged, ByVal handler As EventHandler(Of PropertyChangedEventArgs), ByVal propertyName As String)
        WeakEventManager(Of INotifyPropertyChanged, PropertyChangedEventArgs).RemoveHandler(source, "PropertyChanged", handler)
    End Sub

End Class

''' <summary>
''' CollectionChanged of a source, held weakly.
''' </summary>
Friend NotInheritable Class CollectionChangedEventManager

    Private Sub New()
    End Sub

    Public Shared Sub [AddHandler](ByVal source As INotifyCollectionChanged, ByVal handler As EventHandler(Of NotifyCollectionChangedEventArgs))
        WeakEventManager(Of INotifyCollectionChanged, NotifyCollectionChangedEventArgs).AddHandler(source, "CollectionChanged", handler)
    End Sub

    Public Shared Sub [RemoveHandler](ByVal source As INotifyCollectionChanged, ByVal handler As EventHandler(Of NotifyCollectionChangedEventArgs))
        WeakEventManager(Of INotifyCollectionChanged, NotifyCollectionChangedEventArgs).RemoveHandler(source, "CollectionChanged", handler)
    End Sub

End Class

''' <summary>
''' A listener: its method and a weak reference to its target (static methods have none).
''' </summary>
Friend NotInheritable Class WeakHandler
    Private ReadOnly target As WeakReference
    Private ReadOnly method As MethodInfo

    Friend Sub New(ByVal handler As [Delegate])
        If handler.Target IsNot Nothing Then target = New WeakReference(handler.Target)
        method = handler.Method
    End Sub

    Friend ReadOnly Property IsAlive As Boolean
        Get
            Return target Is Nothing OrElse target.IsAlive
        End Get
    End Property

    Friend Function Matches(ByVal handler As [Delegate]) As Boolean
        Return method.Equals(handler.Method) AndAlso Object.Equals(If(target Is Nothing, Nothing, target.Target), handler.Target)
    End Function

    Friend Sub Invoke(ByVal sender As Object, ByVal e As EventArgs)
        Dim obj As Object = If(target Is Nothing, Nothing, target.Target)
        If obj IsNot Nothing OrElse target Is Nothing Then method.Invoke(obj, {sender, e})
    End Sub
End Class

''' <summary>
''' DataTableCleared of the DataHelper, held weakly.
''' </summary>
Friend Class DataTableClearedEventManager
    Inherits WeakEventManager

    Private Sub New()
    End Sub

    Private Shared ReadOnly Property CurrentManager As DataTableClearedEventManager
        Get
            Dim manager = DirectCast(GetCurrentManager(GetType(DataTableClearedEventManager)), DataTableClearedEventManager)
            If manager Is Nothing Then
                manager = New DataTableClearedEventManager()
                SetCurrentManager(GetType(DataTableClearedEventManager), manager)
            End If
            Return manager
        End Get
    End Property

    Public Shared Sub [AddHandler](ByVal source As DataHelper, ByVal handler As EventHandler(Of DataHelperEventArgs))
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If handler Is Nothing Then Throw New ArgumentNullException("handler")
        CurrentManager.ProtectedAddHandler(source, handler)
    End Sub

    Public Shared Sub [RemoveHandler](ByVal source As DataHelper, ByVal handler As EventHandler(Of DataHelperEventArgs))
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If handler Is Nothing Then Throw New ArgumentNullException("handler")
        CurrentManager.ProtectedRemoveHandler(source, handler)
    End Sub

    Protected Overrides Sub StartListening(ByVal source As Object)
        AddHandler DirectCast(source, DataHelper).DataTableCleared, AddressOf OnDataHelperEvent
    End Sub

    Protected Overrides Sub StopListening(ByVal source As Object)
        RemoveHandler DirectCast(source, DataHelper).DataTableCleared, AddressOf OnDataHelperEvent
    End Sub

    Private Sub OnDataHelperEvent(ByVal sender As Object, ByVal e As DataHelperEventArgs)
        ' DataHelper raises with the data set as sender; the listeners are kept under the DataHelper.
        DeliverEvent(DataHelper.Instance, sender, e)
    End Sub
End Class

''' <summary>
''' DataTableLoaded of the DataHelper, held weakly.
''' </summary>
Friend Class DataTableLoadedEventManager
    Inherits WeakEventManager

    Private Sub New()
    End Sub

    Private Shared ReadOnly Property CurrentManager As DataTableLoadedEventManager
        Get
            Dim manager = DirectCast(GetCurrentManager(GetType(DataTableLoadedEventManager)), DataTableLoadedEventManager)
            If manager Is Nothing Then
                manager = New DataTableLoadedEventManager()
                SetCurrentManager(GetType(DataTableLoadedEventManager), manager)
            End If
            Return manager
        End Get
    End Property

    Public Shared Sub [AddHandler](ByVal source As DataHelper, ByVal handler As EventHandler(Of DataHelperEventArgs))
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If handler Is Nothing Then Throw New ArgumentNullException("handler")
        CurrentManager.ProtectedAddHandler(source, handler)
    End Sub

    Public Shared Sub [RemoveHandler](ByVal source As DataHelper, ByVal handler As EventHandler(Of DataHelperEventArgs))
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If handler Is Nothing Then Throw New ArgumentNullException("handler")
        CurrentManager.ProtectedRemoveHandler(source, handler)
    End Sub

    Protected Overrides Sub StartListening(ByVal source As Object)
        AddHandler DirectCast(source, DataHelper).DataTableLoaded, AddressOf OnDataHelperEvent
    End Sub

    Protected Overrides Sub StopListening(ByVal source As Object)
        RemoveHandler DirectCast(source, DataHelper).DataTableLoaded, AddressOf OnDataHelperEvent
    End Sub

    Private Sub OnDataHelperEvent(ByVal sender As Object, ByVal e As DataHelperEventArgs)
        DeliverEvent(DataHelper.Instance, sender, e)
    End Sub
End Class
