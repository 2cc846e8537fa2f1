' Pairs a date picker with a check box and exposes them as IsSelectionActive and SelectedDate,
' applying the theme before InitializeComponent.
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Tools

Class DatePickerWithCheckBoxControl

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
    Public Property SelectedDate As Nullable(Of DateTime)
        Get
            ' An unchecked or indeterminate box (Nothing counts as False) yields
            ' ParameterExtensions.DefaultDate instead of the picked date, while the setter still
            ' writes to the picker.
            If Me.IsSelectionActive Then
                Return dtpParamSelection.SelectedDate
            End If
            Return ParameterExtensions.DefaultDate
        End Get
        Set(value As Nullable(Of DateTime))
            dtpParamSelection.SelectedDate = value
        End Set
    End Property

End Class
