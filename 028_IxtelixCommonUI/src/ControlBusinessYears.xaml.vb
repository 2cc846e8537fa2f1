' Code-behind that ties the dgYears grid to the ViewModelBusinessYear found in DataContext. On
' load it asks the view model to create a year when the grid is empty, then selects the first row
' if none is selected and focuses the grid. A double-click or Enter on a selected year passes the
' enclosing window to SelectYear.
Imports System.Windows
Imports System.Windows.Input

Public Class ControlBusinessYears

    Private ReadOnly Property ViewModelBusinessYear As ViewModelBusinessYear
        Get
            Return TryCast(DataContext, ViewModelBusinessYear)
        End Get
    End Property

    Private Sub ControlBusinessYears_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        If ViewModelBusinessYear IsNot Nothing Then
            If dgYears.Items.Count = 0 Then
                ViewModelBusinessYear.CreateYear(Window.GetWindow(Me))
            End If
            ' The count is tested again after CreateYear, so Items(0) is only read when a row
            ' actually exists.
            If dgYears.Items.Count > 0 Then
                If dgYears.SelectedItem Is Nothing Then
                    dgYears.SelectedItem = dgYears.Items(0)
                End If
                dgYears.Focus()
            End If

        End If
    End Sub

    Private Sub dgYears_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgYears.MouseDoubleClick
        If ViewModelBusinessYear IsNot Nothing Then
            If ViewModelBusinessYear.SelYear IsNot Nothing Then
                ViewModelBusinessYear.SelectYear(Window.GetWindow(Me))
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub dgYears_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles dgYears.PreviewKeyDown
        If e.Key = Key.Enter Then
            ' Enter is marked handled even without a selection, so the grid's own Enter handling,
            ' which moves to the next row, never runs.
            e.Handled = True
            If ViewModelBusinessYear IsNot Nothing Then
                If ViewModelBusinessYear.SelYear IsNot Nothing Then
                    ViewModelBusinessYear.SelectYear(Window.GetWindow(Me))
                End If
            End If
        End If
    End Sub
End Class
