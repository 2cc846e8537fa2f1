Imports System.Windows

''' <summary>
''' WPF weak event manager for the AfterSaving event of reference collection updaters, data table
''' objects and data row objects. Listeners are held weakly, so subscribing does not keep a listener
''' alive through the source's event.
''' </summary>
Public Class AfterSavingEventManager
    Inherits WeakEventManager

    ' ************************************************************************
    Private Sub New()
        MyBase.New()
    End Sub

    ' ************************************************************************
    Private Shared ReadOnly Property CurrentManager() As AfterSavingEventManager
        Get
            Dim managerType As Type = GetType(AfterSavingEventManager)

            ' The manager is looked up in WPF's weak event table for this manager type. The first
            ' access creates it and registers it, so later calls share the same listener lists.
            Dim instance As AfterSavingEventManager = CType(WeakEventManager.GetCurrentManager(managerType), AfterSavingEventManager)

            If instance Is Nothing Then
                instance = New AfterSavingEventManager()
                WeakEventManager.SetCurrentManager(managerType, instance)
            End If

            Return instance
        End Get
    End Property

    ' ************************************************************************
    ''' <summary>
    ''' Fügt einen Ereignis-Handler zur Eigenschaft <see cref="IDataRowObject.AfterSaving"/>
    ''' </summary>
    ''' <param name="source">Das Objekt, für das der Handler hinzugefügt wird</param>
    ''' <param name="handler">Der Handler</param>
    ''' <exception cref="ArgumentNullException">
    ''' Wenn <paramref name="source"/> oder <paramref name="handler"/> 
    ''' <see langword="null"/> ist.
    ''' </exception>
    Friend Shared Sub [AddHandler](ByVal source As IRefCollectionUpdater, ByVal handler As EventHandler(Of SavingEventArgs))
        ' The same checks are made as in the public overloads. They run before CurrentManager is
        ' touched, so an invalid call never creates or registers the manager.
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If
        If handler Is Nothing Then
            Throw New ArgumentNullException("handler")
        End If

        ' The handler is stored weakly. The first handler for this source makes the base class
        ' call StartListening.
        CurrentManager.ProtectedAddHandler(source, handler)
    End Sub

    ' ************************************************************************
    ''' <summary>
    ''' Fügt einen Ereignis-Handler zur Eigenschaft <see cref="IDataTableObject.AfterSaving"/>
    ''' </summary>
    ''' <param name="source">
    ''' Das Objekt, für das der Handler hinzugefügt wird
    ''' </param>
    ''' <param name="handler">
    ''' Der Handler
    ''' </param>
    ''' <exception cref="ArgumentNullException">
    ''' Wenn <paramref name="source"/> oder <paramref name="handler"/> 
    ''' <see langword="null"/> ist.
    ''' </exception>
    Public Shared Sub [AddHandler](ByVal source As IDataTableObject, ByVal handler As EventHandler(Of SavingEventArgs))
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If
        If handler Is Nothing Then
            Throw New ArgumentNullException("handler")
        End If

        CurrentManager.ProtectedAddHandler(source, handler)
    End Sub

    ' ************************************************************************
    ''' <summary>
    ''' Fügt einen Ereignis-Handler zur Eigenschaft <see cref="IDataRowObject.AfterSaving"/>
    ''' </summary>
    ''' <param name="source">Das Objekt, für das der Handler hinzugefügt wird</param>
    ''' <param name="handler">Der Handler</param>
    ''' <exception cref="ArgumentNullException">
    ''' Wenn <paramref name="source"/> oder <paramref name="handler"/> 
    ''' <see langword="null"/> ist.
    ''' </exception>
    Public Shared Sub [AddHandler](ByVal source As IDataRowObject, ByVal handler As EventHandler(Of SavingEventArgs))
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If
        If handler Is Nothing Then
            Throw New ArgumentNullException("handler")
        End If

        CurrentManager.ProtectedAddHandler(source, handler)
    End Sub

    ' ************************************************************************
    ''' <summary>
    ''' Entfernt einen Ereignis-Handler von der Eigenschaft <see cref="IDataRowObject.AfterSaving"/>
    ''' </summary>
    ''' <param name="source">Das Objekt, für das der Handler entfernt wird</param>
    ''' <param name="handler">Der Handler</param>
    ''' <exception cref="ArgumentNullException">
    ''' Wenn <paramref name="source"/> oder <paramref name="handler"/> 
    ''' <see langword="null"/> ist.
    ''' </exception>
    Friend Shared Sub [RemoveHandler](ByVal source As IRefCollectionUpdater, ByVal handler As EventHandler(Of SavingEventArgs))
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If
        If handler Is Nothing Then
            Throw New ArgumentNullException("handler")
        End If

        ' Once no handler remains for this source, the base class calls StopListening and drops
        ' the source.
        CurrentManager.ProtectedRemoveHandler(source, handler)
    End Sub

    ' ************************************************************************
    ''' <summary>
    ''' Entfernt einen Ereignis-Handler von der Eigenschaft <see cref="IDataTableObject.AfterSaving"/>
    ''' </summary>
    ''' <param name="source">
    ''' Das Objekt, für das der Handler entfernt wird
    ''' </param>
    ''' <param name="handler">
    ''' Der Handler
    ''' </param>
    ''' <exception cref="ArgumentNullException">
    ''' Wenn <paramref name="source"/> oder <paramref name="handler"/> 
    ''' <see langword="null"/> ist.
    ''' </exception>
    Public Shared Sub [RemoveHandler](ByVal source As IDataTableObject, ByVal handler As EventHandler(Of SavingEventArgs))
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If
        If handler Is Nothing Then
            Throw New ArgumentNullException("handler")
        End If

        CurrentManager.ProtectedRemoveHandler(source, handler)
    End Sub

    ' ************************************************************************
    ''' <summary>
    ''' Entfernt einen Ereignis-Handler von der Eigenschaft <see cref="IDataRowObject.AfterSaving"/>
    ''' </summary>
    ''' <param name="source">Das Objekt, für das der Handler entfernt wird</param>
    ''' <param name="handler">Der Handler</param>
    ''' <exception cref="ArgumentNullException">
    ''' Wenn <paramref name="source"/> oder <paramref name="handler"/> 
    ''' <see langword="null"/> ist.
    ''' </exception>
    Public Shared Sub [RemoveHandler](ByVal source As IDataRowObject, ByVal handler As EventHandler(Of SavingEventArgs))
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If
        If handler Is Nothing Then
            Throw New ArgumentNullException("handler")
        End If

        CurrentManager.ProtectedRemoveHandler(source, handler)
    End Sub

    ' ************************************************************************
    ''' <summary>
    ''' Gibt die Listensammlung zurück, die dieser Manager verwendet.
    ''' </summary>
    ''' <returns>Die Listensammlung, die von diesem Manager verwendet wird.</returns>
    Protected Overrides Function NewListenerList() As WeakEventManager.ListenerList
        ' A typed list, so that EventHandler(Of SavingEventArgs) delegates added through
        ' ProtectedAddHandler are invoked with SavingEventArgs.
        Return New ListenerList(Of SavingEventArgs)
    End Function

    ' ************************************************************************
    ''' <summary>
    ''' Beginnt das Abhören an der angegebenen Quelle.
    ''' </summary>
    ''' <param name="source">Das Objekt, an welchem abgehört werden soll</param>
    Protected Overrides Sub StartListening(ByVal source As Object)
        ' The three checks are independent. A source implementing several of these interfaces is
        ' subscribed once per interface, and StopListening must undo exactly the same set, so keep
        ' both methods in step. A source implementing none of them is silently not subscribed.
        Dim refColUpdater As IRefCollectionUpdater = TryCast(source, IRefCollectionUpdater)
        If refColUpdater IsNot Nothing Then
            AddHandler refColUpdater.AfterSaving, AddressOf OnSavingEvent
        End If
        Dim dtObj As IDataTableObject = TryCast(source, IDataTableObject)
        If dtObj IsNot Nothing Then
            AddHandler dtObj.AfterSaving, AddressOf OnSavingEvent
        End If
        Dim drObj As IDataRowObject = TryCast(source, IDataRowObject)
        If drObj IsNot Nothing Then
            AddHandler drObj.AfterSaving, AddressOf OnSavingEvent
        End If
    End Sub

    ' ************************************************************************
    ''' <summary>
    ''' Beendet das Abhören an der angegebenen Quelle.
    ''' </summary>
    ''' <param name="source">Das Objekt, an welchem das Abhören beendet werden soll.</param>
    Protected Overrides Sub StopListening(ByVal source As Object)
        Dim refColUpdater As IRefCollectionUpdater = TryCast(source, IRefCollectionUpdater)
        If refColUpdater IsNot Nothing Then
            RemoveHandler refColUpdater.AfterSaving, AddressOf OnSavingEvent
        End If
        Dim dtObj As IDataTableObject = TryCast(source, IDataTableObject)
        If dtObj IsNot Nothing Then
            RemoveHandler dtObj.AfterSaving, AddressOf OnSavingEvent
        End If
        Dim drObj As IDataRowObject = TryCast(source, IDataRowObject)
        If drObj IsNot Nothing Then
            RemoveHandler drObj.AfterSaving, AddressOf OnSavingEvent
        End If
    End Sub


    ''' <summary>
    ''' This is the only strong subscription on each source. DeliverEvent passes the sender through
    ''' unchanged to the weakly held listeners of that sender.
    ''' </summary>
    Private Sub OnSavingEvent(ByVal sender As Object, ByVal e As SavingEventArgs)
        DeliverEvent(sender, e)
    End Sub

End Class
