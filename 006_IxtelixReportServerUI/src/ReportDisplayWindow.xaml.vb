' Code-behind for a window that only manages its chrome. It uses the shared icon when set,
' restores saved placement when initialized, and saves placement when closing.
Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Interaction logic for ReportDisplayWindow.xaml
''' </summary>
Friend Class ReportDisplayWindow

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If WindowHelper.SpecialWindowIcon IsNot Nothing Then Icon = WindowHelper.SpecialWindowIcon
        Windows.Tools.WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Windows.Tools.WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub
End Class
