' Code-behind that ties the dgClients grid to the ViewModelClient found in DataContext. Once the
' grid loads, it selects the first row if none is selected and focuses the grid. A double-click or
' Enter on a selected client passes the enclosing window to SelectClient.
Imports System.Windows
Imports System.Windows.Input

Public Class ControlClient

    Private ReadOnly Property ViewModelClient As ViewModelClient
        Get
            Return TryCast(DataContext, ViewModelClient)
        End Get
    End Property

    ''' <summary>
    ''' Runs on the grid's own Loaded event, and no client is created here, so an empty list leaves
    ''' the grid unselected and unfocused.
    ''' </summary>
    Private Sub dgClients_Loaded(sender As Object, e As RoutedEventArgs) Handles dgClients.Loaded
        If ViewModelClient IsNot Nothing Then

            If dgClients.Items.Count > 0 Then
                If dgClients.SelectedItem Is Nothing Then
                    dgClients.SelectedItem = dgClients.Items(0)
                End If
                dgClients.Focus()
            End If
        End If
    End Sub

    Private Sub dgClients_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgClients.MouseDoubleClick
        If ViewModelClient IsNot Nothing Then
            If ViewModelClient.SelClient IsNot Nothing Then
                ViewModelClient.SelectClient(Window.GetWindow(Me))
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub dgClients_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles dgClients.PreviewKeyDown
        If e.Key = Key.Enter Then
            ' Enter is swallowed in the preview phase whether or not a client is selected.
            e.Handled = True
            If ViewModelClient IsNot Nothing Then
                If ViewModelClient.SelClient IsNot Nothing Then
                    ViewModelClient.SelectClient(Window.GetWindow(Me))
                End If
            End If
        End If
    End Sub

End Class
