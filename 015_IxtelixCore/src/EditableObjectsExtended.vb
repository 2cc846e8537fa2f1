' A collection that tracks whether it or any of its items has changes and can accept or roll back
' those changes. The first insert, remove or clear snapshots the base's original list into a
' private backup and sets HasChanges. Each item's HasChangesChanged, AcceptChangesCommitted and
' RejectChangesCommitted events are subscribed and passed on from the collection. AcceptChanges
' and RejectChanges act on every child, raise the matching committed event and clear the flag.
' RejectChanges also puts the backed-up items back.
Imports System.ComponentModel

''' <summary>
''' EditableObjectsExtended class extends the base class for collections with change tracking of its items
''' </summary>
<Serializable()> _
Public MustInherit Class EditableObjectsExtended(Of T As EditableObjectExtended)
    Inherits EditableObjects(Of T)
    Implements INotifyHasChanges, INotifyChangesCommitted


#Region " Constructor "

    Protected Sub New()
        ' do nothing
    End Sub

    Protected Sub New(ByVal collection As IEnumerable(Of T))
        MyBase.New(collection)
    End Sub

#End Region

#Region " HasChanges "
    Private _hasChanges As Boolean = False

    Public ReadOnly Property HasChanges() As Boolean Implements INotifyHasChanges.HasChanges
        Get
            Return _hasChanges
        End Get
    End Property

    Public Overridable Sub AcceptChanges() Implements INotifyChangesCommitted.AcceptChanges

        ' Captured while the flag is still set, because SetNoHasChanges clears it after the event
        ' is raised.
        Dim hsCh = HasChanges
        If HasChanges Then

            ' Any AcceptChangesCommitted event a child raises here is passed on through
            ' OnAcceptChangesCommitted, before the collection's own event.
            For Each child As T In Me
                child.AcceptChanges()
            Next

            ' child collection settings
            BackupList()

            OnAcceptChangesCommittedCore(hsCh)

            ' Cleared last so that HasChanges is still True while the committed events run.
            SetNoHasChanges()

        End If
    End Sub

    Public Overridable Sub RejectChanges() Implements INotifyChangesCommitted.RejectChanges

        Dim hsCh = HasChanges

        If HasChanges Then


            ' Sort and Direction are saved because RestoreList clears and refills the list, and
            ' they are written back once the children have been rejected.
            Dim sortValue = Sort
            Dim Dir = Direction

            ' Membership is restored before the children reject, so items that were removed are
            ' rejected as well.
            RestoreList()

            For Each child As T In Me
                child.RejectChanges()
            Next

            Sort = sortValue
            Direction = Dir

            OnRejectChangesCommittedCore(hsCh)
            SetNoHasChanges()

        End If

    End Sub

    ''' <summary>
    ''' The backup must be taken before MyBase.InsertItem, so that it holds the contents from before
    ''' the first edit.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)

        If item IsNot Nothing Then
            AddHandlerInternal(item)
        End If

        ' only when first item added
        If Not _hasChanges Then
            BackupList()
            SetHasChanges()
        End If

        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)

        ' The item is fetched before removal so that its handlers can still be detached.
        Dim item = Me(index)
        If item IsNot Nothing Then
            ' remove removed item 
            RemoveHandlerInternal(item)
        End If
        ' When First item removed
        If Not _hasChanges Then
            BackupList()
            SetHasChanges()
        End If

        MyBase.RemoveItem(index)
    End Sub


    ''' <summary>
    ''' Takes the backup before the base clears the items. Once HasChanges is set, later clears skip
    ''' the backup.
    ''' </summary>
    Protected Overrides Sub ClearItems()

        ' When First item removed
        If Not _hasChanges Then
            BackupList()
            SetHasChanges()
        End If
        MyBase.ClearItems()
    End Sub

    ' Original list may be changed on added item or clear item
    <NonSerialized()> _
    Private unchangedList As List(Of T)
    ''' <summary>
    ''' Creates the backup on first use. It is also rebuilt after deserialization, since the field
    ''' is NonSerialized. It recopies OriginalList only when the counts differ. Old entries are
    ''' detached first so that rebuilding does not subscribe them twice.
    ''' </summary>
    Private Sub BackupList()

        If unchangedList Is Nothing Then
            unchangedList = New List(Of T)
        End If

        If unchangedList.Count <> OriginalListCount Then
            ' deregister items in list
            For Each item As T In unchangedList
                RemoveHandlerInternal(item)
            Next
            unchangedList.Clear()

            unchangedList.AddRange(OriginalList)
            ' register items in list
            For Each item As T In unchangedList
                AddHandlerInternal(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs only when a backup exists and its count differs from OriginalListCount. It detaches the
    ''' current items, refills the list from the backup and reattaches handlers. Listeners get one
    ''' Reset instead of per-item notices.
    ''' </summary>
    Private Sub RestoreList()
        If unchangedList IsNot Nothing AndAlso _
                unchangedList.Count <> OriginalListCount Then

            ' de-register handler first before clear
            For Each Item As T In Me
                RemoveHandlerInternal(Item)
            Next

            ' HasChanges is still True here, so ClearItems does not overwrite the backup being
            ' restored.
            Clear()

            AddRange(unchangedList)
            For Each Item As T In Me
                AddHandlerInternal(Item)
            Next
            If RaiseListChangedEvents Then
                OnListChanged(New ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.Reset, -1))
                OnCollectionReset()
            End If

        End If
    End Sub

    Private Sub AddHandlerInternal(ByVal item As T)

        If item IsNot Nothing Then
            ' The same three handlers serve every item, so the sender identifies which item fired.
            AddHandler item.HasChangesChanged, AddressOf OnHasChangesChanged
            AddHandler item.AcceptChangesCommitted, AddressOf OnAcceptChangesCommitted
            AddHandler item.RejectChangesCommitted, AddressOf OnRejectChangesCommitted
        End If
    End Sub

    Private Sub RemoveHandlerInternal(ByVal item As T)
        If item IsNot Nothing Then
            RemoveHandler item.HasChangesChanged, AddressOf OnHasChangesChanged
            RemoveHandler item.AcceptChangesCommitted, AddressOf OnAcceptChangesCommitted
            RemoveHandler item.RejectChangesCommitted, AddressOf OnRejectChangesCommitted
        End If
    End Sub

    ''' <summary>
    ''' Raises the event only on a False-to-True transition, so repeated edits notify once.
    ''' </summary>
    Protected Sub SetHasChanges()
        If Not _hasChanges Then
            _hasChanges = True

            OnHasChangesChanged(_hasChanges)

        End If
    End Sub
    Private Sub INotifyHasChanges_SetHasChanges() Implements INotifyHasChanges.SetHasChanges
        Me.SetHasChanges()
    End Sub

    Protected Sub SetNoHasChanges()
        If _hasChanges Then
            _hasChanges = False
            OnHasChangesChanged(_hasChanges)
        End If
    End Sub

    Private Sub INotifyHasChanges_SetNoHasChanges() Implements INotifyHasChanges.SetNoHasChanges
        Me.SetNoHasChanges()
    End Sub
    ' search first item with changes 
    Private Sub TrySetNoHaschanges()

        ' Once the collection is empty, no item can hold changes.
        If Me.Count = 0 Then
            SetNoHasChanges()
        End If
        ' The flag stays set while at least one item still reports HasChanges.
        If Me.Where(Function(itm As T) itm.HasChanges).Count = 0 Then

            SetNoHasChanges()

        End If

    End Sub

    ''' <summary>
    ''' An item turning dirty marks the collection at once. An item turning clean only clears the
    ''' collection's flag after every item has been checked.
    ''' </summary>
    Private Sub OnHasChangesChanged(ByVal sender As Object, ByVal e As HasChangesEventArgs)

        If e.HasChanges Then
            SetHasChanges()
        Else
            TrySetNoHaschanges()
        End If
    End Sub

    ''' <summary>
    ''' Passes on the item's committed notice with the item's HasChanges value, but with the
    ''' collection as sender.
    ''' </summary>
    Private Sub OnAcceptChangesCommitted(ByVal sender As Object, e As ChangesCommittedEventArgs)
        OnAcceptChangesCommittedCore(e.HasChanges)
    End Sub
    Private Sub OnRejectChangesCommitted(ByVal sender As Object, e As ChangesCommittedEventArgs)
        OnRejectChangesCommittedCore(e.HasChanges)
    End Sub

    ''' <summary>
    ''' Overridable hook. Every change of the flag is announced through HasChangesChanged.
    ''' </summary>
    Protected Overridable Sub OnHasChangesChanged(ByVal hasChanges As Boolean)
        RaiseEvent HasChangesChanged(Me, New HasChangesEventArgs(hasChanges))
    End Sub

    ''' <summary>
    ''' Event aangemaakt zodat dit object gebruikt kan worden in WeakEventManager
    ''' </summary>
    <NonSerialized()> _
    Public Event HasChangesChanged As HasChangesEventHandler Implements INotifyHasChanges.HasChangesChanged

    ''' <summary>
    ''' Event for changes committed check EditableObjectExtended for comment
    ''' </summary>
    Private Sub OnAcceptChangesCommittedCore(hasChanges As Boolean)
        ' A shared flag on EditableObjectExtended turns off these notifications for every
        ' instance.
        If Not EditableObjectExtended.NoRaiseAcceptChangesCommitted Then
            OnAcceptChangesCommitted(hasChanges)
        End If
    End Sub
    Protected Overridable Sub OnAcceptChangesCommitted(hasChanges As Boolean)
        RaiseEvent AcceptChangesCommitted(Me, New ChangesCommittedEventArgs(CommittedAction.Accept, hasChanges))
    End Sub


    <NonSerialized()> _
    Public Event AcceptChangesCommitted As ChangesCommittedEventHandler(Of ChangesCommittedEventArgs) Implements INotifyChangesCommitted.AcceptChangesCommitted

    Private Sub OnRejectChangesCommittedCore(hasChanges As Boolean)
        ' Reject notifications are turned off by the same shared flag as accept notifications.
        If Not EditableObjectExtended.NoRaiseAcceptChangesCommitted Then
            OnRejectChangesCommitted(hasChanges)
        End If
    End Sub
    Protected Overridable Sub OnRejectChangesCommitted(hasChanges As Boolean)
        RaiseEvent RejectChangesCommitted(Me, New ChangesCommittedEventArgs(CommittedAction.Reject, hasChanges))
    End Sub

    <NonSerialized()> _
    Public Event RejectChangesCommitted As ChangesCommittedEventHandler(Of ChangesCommittedEventArgs) Implements INotifyChangesCommitted.RejectChangesCommitted

#End Region

End Class
