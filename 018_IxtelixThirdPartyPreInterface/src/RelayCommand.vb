' WPF command objects that wrap delegates: MyICommand runs a parameterless action, and
' RelayCommand(Of T) casts the command parameter to T before calling its action and predicate.
' Without a predicate a command is always executable and CanExecuteChanged subscriptions are
' ignored. With one, handlers go to CommandManager.RequerySuggested, so WPF re-queries CanExecute
' on its own, and OnCanExecuteChanged forces that re-query for every command.
Imports System.Windows.Input

Public Class MyICommand
    Implements ICommand

    Public Sub New(execute As Action)
        Me.New(execute, Nothing)
    End Sub

    Public Sub New(execute As Action, canExecute As Func(Of Boolean))
        ' A Nothing action is rejected here, so Execute can invoke it without a check.
        If execute Is Nothing Then Throw New ArgumentNullException("execute")

        _execute = execute
        _canExecute = canExecute
    End Sub

    ''' <summary>
    ''' Handlers are forwarded to CommandManager.RequerySuggested only when a predicate exists, and
    ''' removal applies the same check, so add and remove stay symmetric.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            If _canExecute IsNot Nothing Then AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            If _canExecute IsNot Nothing Then RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
            ' Raising calls no handler directly; it asks CommandManager to re-query all commands,
            ' which then raises RequerySuggested.
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return If(_canExecute Is Nothing, True, _canExecute.Invoke())
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _execute.Invoke()
    End Sub

    Public Sub OnCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub

    Private ReadOnly _execute As Action
    Private ReadOnly _canExecute As Func(Of Boolean)
End Class

Public Class RelayCommand(Of T)
    Implements ICommand

    Public Sub New(execute As Action(Of T))
        Me.New(execute, Nothing)
    End Sub

    Public Sub New(execute As Action(Of T), canExecute As Func(Of T, Boolean))
        If execute Is Nothing Then Throw New ArgumentNullException("execute")

        _execute = execute
        _canExecute = canExecute
    End Sub

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            If _canExecute IsNot Nothing Then AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            If _canExecute IsNot Nothing Then RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' CType throws InvalidCastException if the parameter cannot convert to T, and a Nothing
        ' parameter becomes T's default, for example 0 for Integer.
        Return If(_canExecute Is Nothing, True, _canExecute.Invoke(CType(parameter, T)))
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _execute.Invoke(CType(parameter, T))
    End Sub

    Public Sub OnCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub

    Private ReadOnly _execute As Action(Of T)
    Private ReadOnly _canExecute As Func(Of T, Boolean)
End Class
