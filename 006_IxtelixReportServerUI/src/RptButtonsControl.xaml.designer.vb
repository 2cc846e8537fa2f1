Partial Public Class RptButtonsControl
    Inherits Global.System.Windows.Controls.UserControl
    Implements Global.System.Windows.Markup.IComponentConnector

    '''<summary>
    '''btnPlaceHolder name field.
    '''</summary>
    Friend WithEvents btnPlaceHolder As Global.System.Windows.Controls.StackPanel

    '''<summary>
    '''cboReports name field.
    '''</summary>
    Friend WithEvents cboReports As Global.System.Windows.Controls.ComboBox

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/Ixtelix.ReportServer.UI;component/controls/rptbuttonscontrol.xaml", Global.System.UriKind.Relative)

        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)

    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.btnPlaceHolder = CType(target, Global.System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 2) Then
            Me.cboReports = CType(target, Global.System.Windows.Controls.ComboBox)
            Return
        End If
        Me._contentLoaded = True
    End Sub
End Class
