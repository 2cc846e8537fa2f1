' Window that takes its saved size and position from a shared saver on initialization and hands
' them back to it while closing.
Imports System.ComponentModel
Imports System.Windows
Imports Ixtelix.Windows.Controls
Imports Ixtelix.Windows.Tools


Public Class LicenseDetailsWindow

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub ActivatedLicensesWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub

    ''' <summary>
    ''' Saving in Closing runs before the window is gone, so its final size and position are still
    ''' there to record.
    ''' </summary>
    Private Sub ActivatedLicensesWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub


End Class
