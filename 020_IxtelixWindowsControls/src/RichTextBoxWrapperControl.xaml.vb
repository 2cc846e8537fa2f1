Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.Windows.Tools

''' <summary>
''' A RichTextBox whose content is bound as an RTF string (RtfText). DataGridRichTextColumn hosts
''' it in its cells; F8 opens the text in the RTF editor.
''' </summary>
Partial Public Class RichTextBoxWrapperControl

    Private syncInProgress As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Shared ReadOnly RtfTextProperty As DependencyProperty =
        DependencyProperty.Register("RtfText", GetType(String), GetType(RichTextBoxWrapperControl),
            New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnRtfTextChanged))

    <Bindable(True)>
    Public Property RtfText As String
        Get
            Return CStr(GetValue(RtfTextProperty))
        End Get
        Set(value As String)
            SetValue(RtfTextProperty, value)
        End Set
    End Property

    Private Shared Sub OnRtfTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctrl = DirectCast(d, RichTextBoxWrapperControl)
        If ctrl.syncInProgress Then Exit Sub
        ctrl.syncInProgress = True
        ctrl.rtfBox.Document = StringExtensions.ConvertRtfTextToFlowDoc(ctrl.RtfText)
        ctrl.syncInProgress = False
    End Sub

    Private Sub rtfBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles rtfBox.TextChanged
        If syncInProgress Then Exit Sub
        syncInProgress = True
        RtfText = StringExtensions.ConvertFlowDocToRtfText(rtfBox.Document)
        syncInProgress = False
    End Sub

End Class

''' <summary>
''' The RTF editor window: a copy of the box's text with the RtfToolbarEditor above it.
''' </summary>
Friend Module RtfEditorExtensions

    ''' <summary>
    ''' Modal; the edited text goes back into the box when the window closes.
    ''' </summary>
    <Extension()>
    Public Sub OpenRtfEditor(rtfBox As RichTextBox)
        If rtfBox Is Nothing Then Throw New ArgumentNullException("rtfBox")

        Dim editBox As New RichTextBox With {
            .Document = StringExtensions.ConvertRtfTextToFlowDoc(StringExtensions.ConvertFlowDocToRtfText(rtfBox.Document)),
            .AcceptsTab = True,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Dim toolbar As New RtfToolbarEditor
        AddHandler editBox.SelectionChanged, Sub(s, e) toolbar.SynchronizeWith(editBox.Selection)

        Dim panel As New DockPanel
        DockPanel.SetDock(toolbar, Dock.Top)
        panel.Children.Add(toolbar)
        panel.Children.Add(editBox)

        Dim win As New Window With {.Title = "RTF", .Content = panel, .Width = 640, .Height = 420,
                                    .Owner = Window.GetWindow(rtfBox), .WindowStartupLocation = WindowStartupLocation.CenterOwner}
        win.ShowDialog()

        rtfBox.Document = StringExtensions.ConvertRtfTextToFlowDoc(StringExtensions.ConvertFlowDocToRtfText(editBox.Document))
    End Sub

End Module
