Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ReportServer.Api

''' <summary>
''' Interaction logic for ReportPropertiesControl.xaml
''' </summary>
Friend Class ReportPropertiesControl
    Inherits UserControl


    ''' <summary>
    ''' The theme is applied before InitializeComponent, so it is already in place when the XAML
    ''' content is built.
    ''' </summary>
    Public Sub New()
        ' Apply Theme
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

        InitializeComponent()
    End Sub

End Class
