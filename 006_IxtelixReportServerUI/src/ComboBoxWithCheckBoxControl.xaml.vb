' Wraps a combo box paired with a check box in a user control and exposes the combo box's items,
' selection and binding paths as plain pass-through properties. The check box decides whether the
' selection counts: SelectedValue reads the combo box only while chkActive is checked and
' otherwise reports ParameterExtensions.DefaultText. Every setter writes straight to the inner
' controls whatever the check box state. The theme is applied before InitializeComponent builds
' the XAML content.
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Tools

Class ComboBoxWithCheckBoxControl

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
    Public Property ItemsSource As Collections.IEnumerable
        Get
            Return cboParamSelection.ItemsSource
        End Get
        Set(value As Collections.IEnumerable)
            cboParamSelection.ItemsSource = value
        End Set
    End Property
    Public Property SelectedItem As Object
        Get
            Return cboParamSelection.SelectedItem
        End Get
        Set(value As Object)
            cboParamSelection.SelectedItem = value
        End Set
    End Property
    Public Property SelectedValue As Object
        Get
            ' Comparing a Nullable(Of Boolean) with True yields Nothing when the check box is
            ' indeterminate, and If treats that as False, so both unchecked and indeterminate fall
            ' through to DefaultText.
            If IsSelectionActive = True Then
                Return cboParamSelection.SelectedValue
            End If

            Return ParameterExtensions.DefaultText
        End Get
        Set(value As Object)
            cboParamSelection.SelectedValue = value
        End Set
    End Property
    Public Property SelectedValuePath As String
        Get
            Return cboParamSelection.SelectedValuePath
        End Get
        Set(value As String)
            cboParamSelection.SelectedValuePath = value
        End Set
    End Property
    Public Property DisplayMemberPath As String
        Get
            Return cboParamSelection.DisplayMemberPath
        End Get
        Set(value As String)
            cboParamSelection.DisplayMemberPath = value
        End Set
    End Property
    Public ReadOnly Property Items As ItemCollection
        Get
            Return cboParamSelection.Items
        End Get
    End Property

    Private Sub cboParamSelection_DropDownOpened(sender As Object, e As EventArgs) Handles cboParamSelection.DropDownOpened
        UIServices.SetBusyState()
    End Sub

    Private Sub cboParamSelection_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles cboParamSelection.IsEnabledChanged
        ' Focus moves to the combo box only when it switches to enabled; being disabled leaves
        ' focus where it is.
        If cboParamSelection.IsEnabled = True Then cboParamSelection.Focus()
    End Sub
End Class
