Partial Class RptParamTypeDetailsControl
    Inherits Global.System.Windows.Controls.UserControl
    Implements Global.System.Windows.Markup.IComponentConnector

    '''<summary>
    '''lblParType name field.
    '''</summary>
    Friend WithEvents lblParType As Global.System.Windows.Controls.Label

    '''<summary>
    '''cboParType name field.
    '''</summary>
    Friend WithEvents cboParType As Global.System.Windows.Controls.ComboBox

    '''<summary>
    '''lblAppVarName name field.
    '''</summary>
    Friend WithEvents lblAppVarName As Global.System.Windows.Controls.Label

    '''<summary>
    '''txtAppVarName name field.
    '''</summary>
    Friend WithEvents txtAppVarName As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''lblNameD name field.
    '''</summary>
    Friend WithEvents lblNameD As Global.System.Windows.Controls.Label

    '''<summary>
    '''txtNameD name field.
    '''</summary>
    Friend WithEvents txtNameD As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''lblNameF name field.
    '''</summary>
    Friend WithEvents lblNameF As Global.System.Windows.Controls.Label

    '''<summary>
    '''txtNameF name field.
    '''</summary>
    Friend WithEvents txtNameF As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''lblNameI name field.
    '''</summary>
    Friend WithEvents lblNameI As Global.System.Windows.Controls.Label

    '''<summary>
    '''txtNameI name field.
    '''</summary>
    Friend WithEvents txtNameI As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''lblNameE name field.
    '''</summary>
    Friend WithEvents lblNameE As Global.System.Windows.Controls.Label

    '''<summary>
    '''txtNameE name field.
    '''</summary>
    Friend WithEvents txtNameE As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''lblDefaultValue name field.
    '''</summary>
    Friend WithEvents lblDefaultValue As Global.System.Windows.Controls.Label

    '''<summary>
    '''txtDefaultValue name field.
    '''</summary>
    Friend WithEvents txtDefaultValue As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''lblAppType name field.
    '''</summary>
    Friend WithEvents lblAppType As Global.System.Windows.Controls.Label

    '''<summary>
    '''cboAppType name field.
    '''</summary>
    Friend WithEvents cboAppType As Global.System.Windows.Controls.ComboBox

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
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/Ixtelix.ReportServer.UI;component/controls/rptparamtypedetailscontrol.xaml", Global.System.UriKind.Relative)

        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)

    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.lblParType = CType(target, Global.System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 2) Then
            Me.cboParType = CType(target, Global.System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 3) Then
            Me.lblAppVarName = CType(target, Global.System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 4) Then
            Me.txtAppVarName = CType(target, Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.lblNameD = CType(target, Global.System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 6) Then
            Me.txtNameD = CType(target, Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.lblNameF = CType(target, Global.System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 8) Then
            Me.txtNameF = CType(target, Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 9) Then
            Me.lblNameI = CType(target, Global.System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 10) Then
            Me.txtNameI = CType(target, Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.lblNameE = CType(target, Global.System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 12) Then
            Me.txtNameE = CType(target, Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 13) Then
            Me.lblDefaultValue = CType(target, Global.System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 14) Then
            Me.txtDefaultValue = CType(target, Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 15) Then
            Me.lblAppType = CType(target, Global.System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 16) Then
            Me.cboAppType = CType(target, Global.System.Windows.Controls.ComboBox)
            Return
        End If
        Me._contentLoaded = True
    End Sub
End Class
