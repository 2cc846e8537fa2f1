''' <summary>
''' Argumente der Events AcceptChangesCommitted und RejectChangesCommitted.
''' </summary>
Public Class ChangesCommittedEventArgs
    Inherits EventArgs

    Private ReadOnly _action As CommittedAction
    Private ReadOnly _hasChanges As Boolean

    Public Sub New(action As CommittedAction, hasChanges As Boolean)
        _action = action
        _hasChanges = hasChanges
    End Sub

    ''' <summary>
    ''' Angenommen oder abgewiesen.
    ''' </summary>
    Public ReadOnly Property Action As CommittedAction
        Get
            Return _action
        End Get
    End Property

    ''' <summary>
    ''' Gibt an, ob vor dem Abschluss Änderungen vorhanden waren.
    ''' </summary>
    Public ReadOnly Property HasChanges As Boolean
        Get
            Return _hasChanges
        End Get
    End Property
End Class
