' Restores the window's saved size and position through WinStateSaver when it initializes and
' saves them again as it closes; unlike the licenses window, closing is never cancelled here.
Imports System.ComponentModel
Imports Ixtelix.Windows.Tools

''' <summary>
''' Interaktionslogik für PasswordRequestWindow.xaml
''' </summary>
Partial Public Class PasswordRequestWindow

    Private Sub ActivatedLicensesWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub

    Private Sub ActivatedLicensesWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub
End Class
