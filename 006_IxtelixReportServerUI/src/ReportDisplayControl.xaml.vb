' Shows a Crystal Reports document in an embedded viewer. On Loaded, it sets the viewer's owner
' window and, when the DataContext is a Report, takes the print-button setting from that Report's
' manager. ReportSource passes through to the viewer core.
Imports System.Windows
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Tools

Friend Class ReportDisplayControl
    Public Sub New()
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Private Sub ReportDisplayControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        crViewer.Owner = UIHelper.GetWindow(Me)

        Dim rep = TryCast(DataContext, Report)
        ' If DataContext is not a Report, the viewer's print-button setting stays unchanged.
        If rep IsNot Nothing Then
            crViewer.ShowPrintButton = rep.Manager.CrRptShowPrintButton
        End If
    End Sub

    Public Property ReportSource As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Get
            ' CType throws if the viewer holds a source that is not a ReportDocument.
            Return CType(crViewer.ViewerCore.ReportSource, CrystalDecisions.CrystalReports.Engine.ReportDocument)
        End Get
        Set(value As CrystalDecisions.CrystalReports.Engine.ReportDocument)
            crViewer.ViewerCore.ReportSource = value
        End Set
    End Property

End Class
