' A login panel that collects a user name, password and profile and hands them to a host through
' the Login and Cancel events. It does not check the credentials itself. Each property reads or
' writes the child controls directly, so the text boxes and combo box are the only place this
' state is stored. Pressing Enter moves from the name box to the password box, and Enter in the
' password or profile box clicks the login button. Setting Profiles decides whether the profile
' picker appears, and each error label is shown only while it holds visible text.
Imports Ixtelix.Ces.Api

Namespace UI
''' <summary>
''' Una control de identificación Ixtelix.
''' </summary>
Friend Class ControlLoginGroup

    ''' <summary>
    ''' Crea una identificación de control Ixtelix.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' The captions are assigned after InitializeComponent, so they replace any text the
        ' designer set on these controls.
        Me.cmdLogin.Text = GlobalStrings.LoginControl_LoginBtn
        Me.cmdCancel.Text = GlobalStrings.LoginControl_CancelBtn
        Me.lblUserName.Text = GlobalStrings.LoginControl_Name
        Me.lblPassword.Text = GlobalStrings.LoginControl_Password
        Me.lblProfile.Text = GlobalStrings.LoginControl_Profile
    End Sub

    ''' <summary>
    ''' These attributes, repeated on every property below, keep the property out of the designer's
    ''' property grid and out of designer-generated code, so its value is set only at run time.
    ''' </summary>
    <System.ComponentModel.Bindable(False)>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Localizable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property UserName() As String
        Get
            Return (Me.txtUserName.Text)
        End Get
        Set(value As String)
            Me.txtUserName.Text = value
        End Set
    End Property

    <System.ComponentModel.Bindable(False)>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Localizable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Password() As String
        Get
            Return (Me.txtPassword.Text)
        End Get
        Set(value As String)
            Me.txtPassword.Text = value
        End Set
    End Property

    <System.ComponentModel.Bindable(False)>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Localizable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property SelectedProfile() As CesProfile
        Get
            ' SelectedValue may be Nothing or some other type, for example when no item is
            ' selected; TypeOf is False for Nothing, so the getter returns Nothing instead of
            ' failing in CType.
            If Not (TypeOf (Me.cboProfile.SelectedValue) Is CesProfile) Then
                Return Nothing
            End If

            Return (CType(Me.cboProfile.SelectedValue, CesProfile))
        End Get
        Set(value As CesProfile)
            Me.cboProfile.SelectedValue = value
        End Set
    End Property

    <System.ComponentModel.Bindable(False)>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Localizable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Profiles() As CesProfiles
        Get
            ' Each of these guards returns Nothing while the binding source has no data yet.
            If Me.CesProfilesBindingSource Is Nothing Then Return Nothing
            If Me.CesProfilesBindingSource.DataSource Is Nothing Then Return Nothing
            If Me.CesProfilesBindingSource.List Is Nothing Then Return Nothing

            Dim obj As Object = Me.CesProfilesBindingSource
            ' Steps through nested BindingSources until a List is a CesProfiles. For example, if
            ' the outer List is a BindingSource whose List is a CesProfiles, the loop runs once
            ' and returns that collection; any other list type ends the search with Nothing.
            While (Not (TypeOf (CType(obj, BindingSource).List) Is CesProfiles))
                If Not (TypeOf (CType(obj, BindingSource).List) Is BindingSource) Then Return Nothing
                obj = CType(obj, BindingSource).List
            End While

            If Not (TypeOf (CType(obj, BindingSource).List) Is CesProfiles) Then Return Nothing

            Return (CType(CType(obj, BindingSource).List, CesProfiles))
        End Get
        Set(value As CesProfiles)
            If value Is Nothing Then
                ' With no collection, the source is bound to the CesProfiles type, so it holds an
                ' empty list and the picker stays visible.
                Me.CesProfilesBindingSource.DataSource = GetType(CesProfiles)
                Me.cboProfile.Visible = True
                Me.lblProfile.Visible = True
            Else
                Me.CesProfilesBindingSource.DataSource = value

                ' Exactly one profile leaves nothing to choose, so the picker and its label are
                ' hidden. Zero, two or more profiles keep them shown.
                If value.Count = 1 Then
                    Me.cboProfile.Visible = False
                    Me.lblProfile.Visible = False
                Else
                    Me.cboProfile.Visible = True
                    Me.lblProfile.Visible = True
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Bindable(False)>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Localizable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ErrorMessage() As String
        Get
            Return Me.lblError.Text
        End Get
        Set(value As String)
            Me.lblError.Text = value

            ' Null, empty and whitespace-only text all hide the label; for example " " hides it
            ' and "Error" shows it.
            If String.IsNullOrWhiteSpace(Me.lblError.Text) Then
                Me.lblError.Visible = False
            Else
                Me.lblError.Visible = True
            End If
        End Set
    End Property

    <System.ComponentModel.Bindable(False)>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Localizable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property LicenseErrorMsg() As String
        Get
            Return Me.lblLicenseError.Text
        End Get
        Set(value As String)
            Me.lblLicenseError.Text = value

            ' Follows the same visibility rule as ErrorMessage, applied to the licence label.
            If String.IsNullOrWhiteSpace(Me.lblLicenseError.Text) Then
                Me.lblLicenseError.Visible = False
            Else
                Me.lblLicenseError.Visible = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Realiza foco en el texto del UserName
    ''' </summary>
    Public Sub FocusUserName()
        Me.txtUserName.Focus()
        ' Selecting the existing text after focusing means the next keystrokes replace it.
        Me.txtUserName.SelectAll()
    End Sub

    ''' <summary>
    ''' Realiza foco en el texto del password
    ''' </summary>
    Public Sub FocusPassword()
        Me.txtPassword.Focus()
        Me.txtPassword.SelectAll()
    End Sub

    ''' <summary>
    ''' Realiza foco en el texto de  los perfiles
    ''' </summary>
    Public Sub FocusProfiles()
        ' No text is selected here, because the profile picker is a combo box rather than a text
        ' box.
        Me.cboProfile.Focus()
    End Sub

    ''' <summary>
    ''' Evento al presionar el botón de login.
    ''' </summary>
    ''' <param name="sender">Objeto que llama al evento.</param>
    ''' <param name="e">Argumentos del botón.</param>
    Private Sub cmdLogin_Click(sender As Object, e As EventArgs) Handles cmdLogin.Click
        ' Handlers of Login run before this click handler returns.
        Me.OnLogin()
    End Sub

    ''' <summary>
    ''' Evento al presionar el botón de cancelar.
    ''' </summary>
    ''' <param name="sender">Objeto que llama al evento.</param>
    ''' <param name="e">Argumentos del botón.</param>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.OnCancel()
    End Sub

    Private Sub txtUserName_KeyDown(sender As Object, e As KeyEventArgs) Handles txtUserName.KeyDown
        ' Every key except Enter passes through unchanged.
        If e.KeyCode <> Keys.Enter Then Exit Sub
        Me.txtPassword.Focus()
        Me.txtPassword.SelectAll()
    End Sub

    Private Sub txtPassword_KeyDown(sender As Object, e As KeyEventArgs) Handles txtPassword.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        ' PerformClick sends Enter through the same Click handler as the mouse, so Login is raised
        ' from a single place.
        Me.cmdLogin.PerformClick()
    End Sub

    Private Sub cboProfile_KeyDown(sender As Object, e As KeyEventArgs) Handles cboProfile.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        ' Enter in the profile box submits the form, just as it does in the password box.
        Me.cmdLogin.PerformClick()
    End Sub

    ''' <summary>
    ''' Evento que genera un intento de login.
    ''' </summary>
    Public Event Login As EventHandler

    ''' <summary>
    ''' Evento que genera una cancelación del login.
    ''' </summary>
    Public Event Cancel As EventHandler

    ''' <summary>
    ''' Genera el evento de login.
    ''' </summary>
    Protected Sub OnLogin()
        ' The event carries no data, so a handler reads UserName, Password and SelectedProfile
        ' from the sender. If nothing is subscribed, RaiseEvent does nothing.
        RaiseEvent Login(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Genera el evento de cancelación.
    ''' </summary>
    Protected Sub OnCancel()
        ' Like Login, Cancel passes only the control itself and empty arguments.
        RaiseEvent Cancel(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
