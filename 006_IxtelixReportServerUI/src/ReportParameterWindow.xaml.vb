' Window code-behind that hosts a report parameter control and exposes that control's init error
' flag. It restores and saves window placement through WinStateSaver, like the other windows here.
Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Interaction logic for ReportParameterWindow.xaml
''' </summary>
Class ReportParameterWindow
    ''' <summary>
    ''' Forwards ctrlReportParameter's flag, so it can only be read after InitializeComponent has
    ''' created that control.
    ''' </summary>
    Friend ReadOnly Property HasInitError As Boolean
        Get
            Return ctrlReportParameter.HasInitError
        End Get
    End Property
    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If WindowHelper.SpecialWindowIcon IsNot Nothing Then Icon = WindowHelper.SpecialWindowIcon
        Windows.Tools.WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Windows.Tools.WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub
    Private Sub ReportParameterWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Brings the window to the foreground and gives it keyboard focus once its content has
        ' loaded.
        Activate()
        Focus()
    End Sub
End Class
