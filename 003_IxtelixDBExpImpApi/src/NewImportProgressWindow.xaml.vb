Imports System.ComponentModel

''' <summary>
''' Hosts the NewImportProgressViewModel that the caller sets as DataContext before ShowDialog,
''' in the same way as NewExportProgressWindow.
''' </summary>
Public Class NewImportProgressWindow

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Dim viewModel As NewImportProgressViewModel = DirectCast(DataContext, NewImportProgressViewModel)
    AddHandler viewModel.ChangeStateRequested, AddressOf ViewModel_ChangeStateRequested
    viewModel.Start()
  End Sub

  Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    e.Cancel = DirectCast(DataContext, NewImportProgressViewModel).TryClose()
  End Sub

  Private Sub ViewModel_ChangeStateRequested(action As String)
    Dispatcher.Invoke(Sub() ProgressWindowState.Change(Me, action))
  End Sub

End Class

Friend Module ProgressWindowState

  ''' <summary>
  ''' Carries out a state change a progress view model requests from its window.
  ''' </summary>
  Friend Sub Change(win As Window, action As String)
    Select Case action
      Case "Close"
        win.Close()
      Case "Activate"
        win.Activate()
      Case "Focus"
        win.Focus()
    End Select
  End Sub

End Module
