Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' Bearbeitbares Objekt mit Änderungsverfolgung: HasChanges, AcceptChanges und RejectChanges
''' (stellt die Werte seit dem letzten AcceptChanges wieder her).
''' </summary>
<Serializable()>
Public MustInherit Class EditableObjectExtended
    Inherits EditableObject
    Implements INotifyHasChanges, INotifyChangesCommitted

    ''' <summary>
    ''' Unterdrückt für alle Objekte und Listen die Events AcceptChangesCommitted und RejectChangesCommitted.
    ''' </summary>
    Public Shared Property NoRaiseAcceptChangesCommitted As Boolean

    ''' <summary>
    ''' Changed only through SetHasChanges and SetNoHasChanges, so HasChangesChanged fires only when
    ''' the value actually flips.
    ''' </summary>
    Private _hasChanges As Boolean
    ''' <summary>
    ''' Snapshot of Data from before the first change since the last AcceptChanges or RejectChanges.
    ''' RejectChanges restores it.
    ''' </summary>
    Private _originalData As ObjectData
    ''' <summary>
    ''' Records whether changes were already pending at BeginEdit, so CancelEdit knows whether to
    ''' clear HasChanges.
    ''' </summary>
    Private _hasChangesOnBeginEdit As Boolean

    Protected Sub New()
    End Sub

    <XmlIgnore()>
    <Browsable(False)>
    Public ReadOnly Property HasChanges As Boolean Implements INotifyHasChanges.HasChanges
        Get
            Return _hasChanges
        End Get
    End Property

    Friend Overrides Sub OnDataChanging()
        ' SetData calls this before it writes, so the clone still holds the old value. The
        ' snapshot is taken only while the object is clean and has none, so later writes keep the
        ' first one. For example, Name "A" to "B" to "C" leaves the snapshot at "A", and
        ' RejectChanges restores "A".
        If Not _hasChanges AndAlso _originalData Is Nothing Then _originalData = DirectCast(Data.Clone(), ObjectData)
    End Sub

    Friend Overrides Sub OnDataChanged()
        ' Called after the write. HasChangesChanged fires only on the change from clean to
        ' changed.
        SetHasChanges()
    End Sub

    Public Overrides Sub BeginEdit()
        MyBase.BeginEdit()
        ' Read after the base call. The base copies the data only if no edit is running, so a
        ' nested BeginEdit also re-records the flag here.
        _hasChangesOnBeginEdit = _hasChanges
    End Sub

    Public Overrides Sub CancelEdit()
        MyBase.CancelEdit()
        ' If the object was clean at BeginEdit, the base restore brings back exactly that state,
        ' so the snapshot and flag are dropped. If changes were pending before the edit, they stay
        ' pending and the snapshot is kept for RejectChanges.
        If Not _hasChangesOnBeginEdit Then
            _originalData = Nothing
            SetNoHasChanges()
        End If
    End Sub

    Public Overridable Sub AcceptChanges() Implements INotifyChangesCommitted.AcceptChanges
        ' IsNew and the snapshot are cleared even when nothing changed. The event and the flag
        ' reset happen only with changes. The event fires first, so handlers still see HasChanges
        ' as True.
        Dim hsCh = HasChanges
        _isNew = False
        _originalData = Nothing
        If hsCh Then
            OnAcceptChangesCommittedCore(hsCh)
            SetNoHasChanges()
        End If
    End Sub

    Public Overridable Sub RejectChanges() Implements INotifyChangesCommitted.RejectChanges
        Dim hsCh = HasChanges
        If hsCh Then
            ' The snapshot can be Nothing when HasChanges was set through SetHasChanges without
            ' any SetData. In that case the current data is kept.
            If _originalData IsNot Nothing Then Data = _originalData
            _originalData = Nothing
            ' An empty property name tells listeners that every property may have changed.
            OnPropertyChangedCore(String.Empty)
            OnRejectChangesCommittedCore(hsCh)
            SetNoHasChanges()
        End If
    End Sub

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

    ''' <summary>
    ''' Raised directly rather than through RaiseEventHelper, so it runs on the calling thread and
    ''' ignores RaiseChangedEvents.
    ''' </summary>
    Protected Overridable Sub OnHasChangesChanged(ByVal hasChanges As Boolean)
        RaiseEvent HasChangesChanged(Me, New HasChangesEventArgs(hasChanges))
    End Sub

    <NonSerialized()>
    Public Event HasChangesChanged As HasChangesEventHandler Implements INotifyHasChanges.HasChangesChanged

    Private Sub OnAcceptChangesCommittedCore(hasChanges As Boolean)
        ' A single shared flag suppresses this event for all instances.
        If Not NoRaiseAcceptChangesCommitted Then OnAcceptChangesCommitted(hasChanges)
    End Sub
    Protected Overridable Sub OnAcceptChangesCommitted(hasChanges As Boolean)
        RaiseEvent AcceptChangesCommitted(Me, New ChangesCommittedEventArgs(CommittedAction.Accept, hasChanges))
    End Sub

    <NonSerialized()>
    Public Event AcceptChangesCommitted As ChangesCommittedEventHandler(Of ChangesCommittedEventArgs) Implements INotifyChangesCommitted.AcceptChangesCommitted

    Private Sub OnRejectChangesCommittedCore(hasChanges As Boolean)
        ' The same shared flag also suppresses the reject event.
        If Not NoRaiseAcceptChangesCommitted Then OnRejectChangesCommitted(hasChanges)
    End Sub
    Protected Overridable Sub OnRejectChangesCommitted(hasChanges As Boolean)
        RaiseEvent RejectChangesCommitted(Me, New ChangesCommittedEventArgs(CommittedAction.Reject, hasChanges))
    End Sub

    <NonSerialized()>
    Public Event RejectChangesCommitted As ChangesCommittedEventHandler(Of ChangesCommittedEventArgs) Implements INotifyChangesCommitted.RejectChangesCommitted

End Class
