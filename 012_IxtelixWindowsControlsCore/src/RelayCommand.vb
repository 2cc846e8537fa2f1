Imports System.Windows.Input

''' <summary>
''' ICommand that delegates to an Action. The command parameter is ignored.
''' </summary>
Public Class RelayCommand
  Implements ICommand

  ''' <summary>
  ''' Set once in the constructor and never replaced.
  ''' </summary>
  Private ReadOnly _execute As Action
  Private ReadOnly _canExecute As Func(Of Boolean)

  ''' <summary>
  ''' Without canExecute the command is always executable and never subscribes handlers to
  ''' CommandManager.
  ''' </summary>
  Public Sub New(execute As Action)
    Me.New(execute, Nothing)
  End Sub

  ''' <summary>
  ''' execute is required; canExecute may be Nothing (always executable).
  ''' </summary>
  Public Sub New(execute As Action, canExecute As Func(Of Boolean))
    ' A missing action fails here rather than at the first Execute.
    If execute Is Nothing Then Throw New ArgumentNullException(NameOf(execute))
    _execute = execute
    _canExecute = canExecute
  End Sub

  ''' <summary>
  ''' Handlers go to CommandManager.RequerySuggested, so WPF requeries CanExecute on its own.
  ''' </summary>
  Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
    AddHandler(value As EventHandler)
      ' Only a command with a canExecute can change its answer, so only then is the handler passed
      ' to RequerySuggested, which CommandManager holds weakly.
      If _canExecute IsNot Nothing Then AddHandler CommandManager.RequerySuggested, value
    End AddHandler
    RemoveHandler(value As EventHandler)
      If _canExecute IsNot Nothing Then RemoveHandler CommandManager.RequerySuggested, value
    End RemoveHandler
    RaiseEvent(sender As Object, e As EventArgs)
      ' Does not call handlers itself: it asks CommandManager to raise RequerySuggested later, for
      ' all its subscribers.
      CommandManager.InvalidateRequerySuggested()
    End RaiseEvent
  End Event

  Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
    ' canExecute runs anew on each query, so its answer reflects the current state.
    Return If(_canExecute Is Nothing, True, _canExecute())
  End Function

  Public Sub Execute(parameter As Object) Implements ICommand.Execute
    _execute()
  End Sub

  ''' <summary>
  ''' Call this after state that canExecute reads changes outside user input, since CommandManager
  ''' requeries by itself only on input and focus changes.
  ''' </summary>
  Public Sub OnCanExecuteChanged()
    RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
  End Sub

End Class

''' <summary>
''' Same as RelayCommand, but the command parameter is converted to T and passed to both delegates.
''' </summary>
Public Class RelayCommand(Of T)
  Implements ICommand

  Private ReadOnly _execute As Action(Of T)
  Private ReadOnly _canExecute As Func(Of T, Boolean)

  Public Sub New(execute As Action(Of T))
    Me.New(execute, Nothing)
  End Sub

  Public Sub New(execute As Action(Of T), canExecute As Func(Of T, Boolean))
    If execute Is Nothing Then Throw New ArgumentNullException(NameOf(execute))
    _execute = execute
    _canExecute = canExecute
  End Sub

  Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
    AddHandler(value As EventHandler)
      If _canExecute IsNot Nothing Then AddHandler CommandManager.RequerySuggested, value
    End AddHandler
    RemoveHandler(value As EventHandler)
      If _canExecute IsNot Nothing Then RemoveHandler CommandManager.RequerySuggested, value
    End RemoveHandler
    RaiseEvent(sender As Object, e As EventArgs)
      CommandManager.InvalidateRequerySuggested()
    End RaiseEvent
  End Event

  Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
    ' CType turns a Nothing parameter into T's default (for example 0 for Integer) before
    ' canExecute sees it.
    Return If(_canExecute Is Nothing, True, _canExecute(CType(parameter, T)))
  End Function

  Public Sub Execute(parameter As Object) Implements ICommand.Execute
    ' Same conversion as CanExecute, so Execute receives the value that canExecute approved.
    _execute(CType(parameter, T))
  End Sub

  Public Sub OnCanExecuteChanged()
    RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
  End Sub

End Class
