' Code-behind for a WPF control with two data grids; each grid's settings are restored from the
' shared WinStateSaver when it loads and saved back when it unloads.
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.Windows.Tools
Imports Ixtelix.ReportServer.Api
Partial Friend Class ReportLanguagesControl

	Public Sub New()

		' The theme is applied to the control before InitializeComponent builds its XAML content.
		ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

	End Sub

#Region "dgParamLanguages"
	''' <summary>
	''' Saving here and reading back in the Loaded handler use the same arguments, so change both
	''' together.
	''' </summary>
	Private Sub dgParamLanguages_Unloaded(sender As Object, e As RoutedEventArgs) Handles dgParamLanguages.Unloaded
		WinStateSaver.Current.SetDataGridSettings(dgParamLanguages, False, Nothing)
	End Sub

	Private Sub dgParamLanguages_Loaded(sender As Object, e As RoutedEventArgs) Handles dgParamLanguages.Loaded
		WinStateSaver.Current.GetDataGridSettings(dgParamLanguages, False, Nothing)
	End Sub
#End Region

#Region "dgParamDetLanguages"
	Private Sub dgParamDetLanguages_Unloaded(sender As Object, e As RoutedEventArgs) Handles dgParamDetLanguages.Unloaded
		WinStateSaver.Current.SetDataGridSettings(dgParamDetLanguages, False, Nothing)
	End Sub

	Private Sub dgParamDetLanguages_Loaded(sender As Object, e As RoutedEventArgs) Handles dgParamDetLanguages.Loaded
		WinStateSaver.Current.GetDataGridSettings(dgParamDetLanguages, False, Nothing)
	End Sub
#End Region

End Class
