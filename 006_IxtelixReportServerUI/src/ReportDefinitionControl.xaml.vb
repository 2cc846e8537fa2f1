' Hosts a WPF control for editing a report definition bound through DataContext. The theme is
' applied before the XAML content is built. Saving refreshes the edit info only when a Report is
' bound.
Imports System.Windows
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Controls.Core

Friend Class ReportDefinitionControl
    Public Sub New()
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Private ReadOnly Property Report As Report
        Get
            ' Gives Nothing when DataContext is not a Report.
            Return TryCast(DataContext, Report)
        End Get
    End Property

    Private Sub CtrlEditButtons_SaveButtonClick(sender As Object, e As RoutedEventArgs) Handles CtrlEditButtons.SaveButtonClick
        If Report IsNot Nothing Then
            ctrlEditInfo.UpdateInfos()
        End If
    End Sub


End Class
