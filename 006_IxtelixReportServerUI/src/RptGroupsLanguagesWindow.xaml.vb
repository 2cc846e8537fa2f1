' Window code-behind that takes the shared icon when one is set. It reloads saved size and
' position on initialization and writes them back when the window is closing.
Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Interaction logic for RptGroupsLanguagesWindow.xaml
''' </summary>
Partial Public Class RptGroupsLanguagesWindow

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If WindowHelper.SpecialWindowIcon IsNot Nothing Then Icon = WindowHelper.SpecialWindowIcon
        Windows.Tools.WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Windows.Tools.WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub
End Class
