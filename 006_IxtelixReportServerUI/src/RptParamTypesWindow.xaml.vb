' Window code-behind that applies the report server theme at construction. It uses the shared icon
' when set and restores and saves window placement around its lifetime.
Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Interaction logic for RptParamTypesWindow.xaml
''' </summary>
Friend Class RptParamTypesWindow

    Public Sub New()
        ' The theme goes on before InitializeComponent builds the XAML content.
        ThemeSelector.ApplyTheme(Me, Api.ReportServerManager.StyleTemplateNr)
        InitializeComponent()
    End Sub

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If WindowHelper.SpecialWindowIcon IsNot Nothing Then Icon = WindowHelper.SpecialWindowIcon
        Windows.Tools.WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Windows.Tools.WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub
End Class
