' Pairs a text box with a check box, forwarding IsSelectionActive to the check box and Text to the
' text box after applying the theme.
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Tools

Class TextBoxWithCheckBoxControl

    Public Sub New()
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        InitializeComponent()
    End Sub

    Public Property IsSelectionActive As Nullable(Of Boolean)
        Get
            Return chkActive.IsChecked
        End Get
        Set(value As Nullable(Of Boolean))
            chkActive.IsChecked = value
        End Set
    End Property
    Public Property Text As String
        Get
            ' Unless the box is checked (indeterminate counts as not), Text reports
            ' ParameterExtensions.DefaultText; setting Text always writes to the text box.
            If IsSelectionActive = True Then
                Return txtParamSelection.Text
            End If

            Return ParameterExtensions.DefaultText
        End Get
        Set(value As String)
            txtParamSelection.Text = value
        End Set
    End Property

End Class
