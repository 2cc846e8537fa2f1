Imports System.ComponentModel

''' <summary>
''' Hosts the NewExportProgressViewModel that the caller sets as DataContext before ShowDialog:
''' starts it when loaded, lets it refuse a close (TryClose) and follows its requests (Close,
''' Activate, Focus), which may come from a worker thread.
''' </summary>
Public Class NewExportProgressWindow

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Dim viewModel As NewExportProgressViewModel = DirectCast(DataContext, NewExportProgressViewModel)
    AddHandler viewModel.ChangeStateRequested, AddressOf ViewModel_ChangeStateRequested
    viewModel.Start()
  End Sub

  Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    e.Cancel = DirectCast(DataContext, NewExportProgressViewModel).TryClose()
  End Sub

  Private Sub ViewModel_ChangeStateRequested(action As String)
    Dispatcher.Invoke(Sub() ProgressWindowState.Change(Me, action))
  End Sub

End Class
