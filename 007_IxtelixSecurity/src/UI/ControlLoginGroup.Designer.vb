Imports Ixtelix.Ces.Api

Namespace UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ControlLoginGroup
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ControlLoginGroup))
        Me.lblProfile = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.cboProfile = New System.Windows.Forms.ComboBox()
        Me.CesProfilesBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdLogin = New System.Windows.Forms.Button()
        Me.lblError = New System.Windows.Forms.Label()
        Me.lblLicenseError = New System.Windows.Forms.Label()
        CType(Me.CesProfilesBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblProfile
        '
        resources.ApplyResources(Me.lblProfile, "lblProfile")
        Me.lblProfile.Name = "lblProfile"
        '
        'lblPassword
        '
        resources.ApplyResources(Me.lblPassword, "lblPassword")
        Me.lblPassword.Name = "lblPassword"
        '
        'lblUserName
        '
        resources.ApplyResources(Me.lblUserName, "lblUserName")
        Me.lblUserName.Name = "lblUserName"
        '
        'txtUserName
        '
        Me.txtUserName.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(202, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.txtUserName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.txtUserName, "txtUserName")
        Me.txtUserName.Name = "txtUserName"
        '
        'txtPassword
        '
        Me.txtPassword.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(202, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.txtPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.txtPassword, "txtPassword")
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'cboProfile
        '
        Me.cboProfile.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(202, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.cboProfile.DataSource = Me.CesProfilesBindingSource
        Me.cboProfile.DisplayMember = "CboDisplayMember"
        Me.cboProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboProfile.FormattingEnabled = True
        resources.ApplyResources(Me.cboProfile, "cboProfile")
        Me.cboProfile.Name = "cboProfile"
        Me.cboProfile.ValueMember = "CboValueMember"
        '
        'CesProfilesBindingSource
        '
        Me.CesProfilesBindingSource.DataSource = GetType(Ixtelix.Ces.Api.CesProfiles)
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.cmdCancel, "cmdCancel")
        Me.cmdCancel.Name = "cmdCancel"
        '
        'cmdLogin
        '
        Me.cmdLogin.DialogResult = System.Windows.Forms.DialogResult.OK
        resources.ApplyResources(Me.cmdLogin, "cmdLogin")
        Me.cmdLogin.Name = "cmdLogin"
        '
        'lblError
        '
        Me.lblError.BackColor = System.Drawing.Color.Red
        resources.ApplyResources(Me.lblError, "lblError")
        Me.lblError.Name = "lblError"
        '
        'lblLicenseError
        '
        resources.ApplyResources(Me.lblLicenseError, "lblLicenseError")
        Me.lblLicenseError.ForeColor = System.Drawing.Color.Blue
        Me.lblLicenseError.Name = "lblLicenseError"
        '
        'ControlLoginGroup
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.lblLicenseError)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdLogin)
        Me.Controls.Add(Me.lblError)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.cboProfile)
        Me.Controls.Add(Me.lblProfile)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblUserName)
        Me.MaximumSize = New System.Drawing.Size(460, 95)
        Me.MinimumSize = New System.Drawing.Size(460, 95)
        Me.Name = "ControlLoginGroup"
        CType(Me.CesProfilesBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents txtUserName As TextBox
    Private WithEvents txtPassword As TextBox
    Private WithEvents cboProfile As ComboBox
    Private WithEvents cmdCancel As Button
    Private WithEvents cmdLogin As Button
    Private WithEvents lblError As Label
    Private WithEvents CesProfilesBindingSource As BindingSource
    Private WithEvents lblProfile As Label
    Private WithEvents lblPassword As Label
    Private WithEvents lblUserName As Label
    Private WithEvents lblLicenseError As Label
End Class
End Namespace
