Imports System.ComponentModel
Imports System.Windows
Imports Ixtelix.Windows.Tools
''' <summary>
''' Code-behind that restores the window's size and position through WinStateSaver.Current when it
''' initializes, and stores them again when it closes.
''' </summary>
Public Class ErrorMessageWindow

    Private Sub ErrorMessageWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub

    Private Sub ErrorMessageWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub
End Class
