' Window code-behind that uses the shared icon when one is set. It restores the saved size and
' position on initialization and stores them again when the window closes.
Imports Ixtelix.Windows.Tools
Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Interaction logic for ReportDefinitionWindow.xaml
''' </summary>
Friend Class ReportDefinitionWindow
    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If WindowHelper.SpecialWindowIcon IsNot Nothing Then Icon = WindowHelper.SpecialWindowIcon
        Windows.Tools.WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Windows.Tools.WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub
End Class
