' A titled window reports progress through repeated UpdateStatus calls; Finish then shows a result
' text and enables the OK button, which closes the window.
Imports System.Windows

Public Class ProgressBox
    Private Property Status As String
    Private Property Details As String
    Private Property Progress As Integer

    Public Sub New(title As String)
        InitializeComponent()
        Me.Title = title
    End Sub

    Public Sub UpdateStatus(status As String, details As String, progress As Integer)
        Me.txt_status.Text = status
        Me.txt_details.Text = details
        Me.pbar_main_progress.Value = progress
    End Sub

    Public Sub Finish(result As String)
        Me.txt_status.Visibility = Visibility.Collapsed
        Me.txt_details.Text = result
        ' The status text is collapsed and gives up its layout space, while the progress bar is
        ' only hidden and keeps its space.
        Me.pbar_main_progress.Visibility = Visibility.Hidden
        Me.btn_ok.IsEnabled = True
    End Sub

    Private Sub btn_ok_Click(sender As Object, e As RoutedEventArgs) Handles btn_ok.Click
        Me.Close()
    End Sub

End Class
