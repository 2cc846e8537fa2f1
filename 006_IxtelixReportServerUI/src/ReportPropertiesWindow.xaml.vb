' Window code-behind for report properties that only handles the shared icon and the window's
' saved size and position, restored on init and stored on closing.
Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Interaction logic for ReportPropertiesWindow.xaml
''' </summary>
Friend Class ReportPropertiesWindow

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If WindowHelper.SpecialWindowIcon IsNot Nothing Then Icon = WindowHelper.SpecialWindowIcon
        Windows.Tools.WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Windows.Tools.WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub
End Class
