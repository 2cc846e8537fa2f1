' Wraps delegates as WPF ICommand objects so a view can bind buttons or menu items to actions. The
' non-generic class ignores the command parameter, while the generic one casts it to T before
' passing it to both delegates. Re-evaluation of CanExecute is driven by WPF's CommandManager.
' Subscribers are forwarded to RequerySuggested, and raising the event asks the manager to requery
' every command rather than calling this instance's subscribers directly.
Imports System.Windows.Input

Public Class RelayCommand
    Implements ICommand


    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            ' Handlers are forwarded only when a predicate exists, because without one CanExecute
            ' is always true and never needs rechecking.
            If (Me._canExecute IsNot Nothing) Then
                AddHandler System.Windows.Input.CommandManager.RequerySuggested, value
            End If
        End AddHandler

        RemoveHandler(value As EventHandler)
            If (Me._canExecute IsNot Nothing) Then
                RemoveHandler System.Windows.Input.CommandManager.RequerySuggested, value
            End If
        End RemoveHandler

        RaiseEvent(sender As Object, e As System.EventArgs)
            ' This triggers a global requery, after which WPF calls CanExecute again on the bound
            ' commands.
            System.Windows.Input.CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Public Sub New(execute As Action)
        Me.New(execute, Nothing)
    End Sub

    Public Sub New(execute As Action, canExecute As Func(Of Boolean))
        ' A null action is rejected here so Execute needs no check of its own. A null predicate is
        ' allowed and means the command can always run.
        If execute Is Nothing Then
            Throw New ArgumentNullException("execute")
        End If

        Me._execute = execute
        Me._canExecute = canExecute
    End Sub

    Public Overridable Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return If(Me._canExecute Is Nothing, True, Me._canExecute())
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        Me._execute()
    End Sub

    ''' <summary>
    ''' Lets calling code force a requery, for example after a value read by the predicate has
    ''' changed.
    ''' </summary>
    Public Sub OnCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub

    Private ReadOnly _execute As Action

    Private ReadOnly _canExecute As Func(Of Boolean)

End Class

''' <summary>
''' A generic command whose sole purpose is to relay its functionality to other
''' objects by invoking delegates. The default return value for the CanExecute
''' method is 'true'.
''' </summary>
''' <typeparam name="T"></typeparam>
Public Class RelayCommand(Of T)
    Implements System.Windows.Input.ICommand
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            If (Me._canExecute IsNot Nothing) Then
                AddHandler System.Windows.Input.CommandManager.RequerySuggested, value
            End If
        End AddHandler

        RemoveHandler(value As EventHandler)
            If (Me._canExecute IsNot Nothing) Then
                RemoveHandler System.Windows.Input.CommandManager.RequerySuggested, value
            End If
        End RemoveHandler

        RaiseEvent(sender As Object, e As System.EventArgs)
            System.Windows.Input.CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Public Sub New(execute As Action(Of T))
        Me.New(execute, Nothing)
    End Sub

    Public Sub New(execute As Action(Of T), canExecute As Func(Of T, Boolean))
        If execute Is Nothing Then
            Throw New ArgumentNullException("execute")
        End If

        Me._execute = execute
        Me._canExecute = canExecute
    End Sub

    <DebuggerStepThrough> _
    Public Overridable Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        ' CType throws InvalidCastException when parameter cannot be converted to T, so the bound
        ' parameter must match the type argument.
        Return If(Me._canExecute Is Nothing, True, Me._canExecute(CType(parameter, T)))
    End Function

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        Me._execute(CType(parameter, T))
    End Sub

    Public Sub OnCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub

    Private ReadOnly _execute As Action(Of T)

    Private ReadOnly _canExecute As Func(Of T, Boolean)

End Class
