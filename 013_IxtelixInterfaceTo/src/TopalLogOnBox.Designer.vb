<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TopalLogOnBox
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents gbConnect As System.Windows.Forms.GroupBox
    Friend WithEvents cmdConnect As System.Windows.Forms.Button
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtLogin As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents lblLogin As System.Windows.Forms.Label
    Friend WithEvents lblIP As System.Windows.Forms.Label
    Friend WithEvents gbClientProfile As System.Windows.Forms.GroupBox
    Friend WithEvents cboClients As System.Windows.Forms.ComboBox
    Friend WithEvents cboFiscalYears As System.Windows.Forms.ComboBox
    Friend WithEvents lblClients As System.Windows.Forms.Label
    Friend WithEvents lblFiscalYear As System.Windows.Forms.Label
    Private WithEvents txtIP As System.Windows.Forms.TextBox

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.gbConnect = New System.Windows.Forms.GroupBox()
        Me.cmdConnect = New System.Windows.Forms.Button()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtLogin = New System.Windows.Forms.TextBox()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblLogin = New System.Windows.Forms.Label()
        Me.lblIP = New System.Windows.Forms.Label()
        Me.gbClientProfile = New System.Windows.Forms.GroupBox()
        Me.cboClients = New System.Windows.Forms.ComboBox()
        Me.cboFiscalYears = New System.Windows.Forms.ComboBox()
        Me.lblClients = New System.Windows.Forms.Label()
        Me.lblFiscalYear = New System.Windows.Forms.Label()
        Me.gbConnect.SuspendLayout()
        Me.gbClientProfile.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbConnect
        '
        Me.gbConnect.Controls.Add(Me.cmdConnect)
        Me.gbConnect.Controls.Add(Me.txtPassword)
        Me.gbConnect.Controls.Add(Me.txtLogin)
        Me.gbConnect.Controls.Add(Me.txtIP)
        Me.gbConnect.Controls.Add(Me.lblPassword)
        Me.gbConnect.Controls.Add(Me.lblLogin)
        Me.gbConnect.Controls.Add(Me.lblIP)
        Me.gbConnect.Location = New System.Drawing.Point(3, 3)
        Me.gbConnect.Name = "gbConnect"
        Me.gbConnect.Size = New System.Drawing.Size(227, 152)
        Me.gbConnect.TabIndex = 0
        Me.gbConnect.TabStop = False
        Me.gbConnect.Text = "Connect"
        '
        'cmdConnect
        '
        Me.cmdConnect.Location = New System.Drawing.Point(142, 120)
        Me.cmdConnect.Name = "cmdConnect"
        Me.cmdConnect.Size = New System.Drawing.Size(75, 23)
        Me.cmdConnect.TabIndex = 6
        Me.cmdConnect.Text = "Connect"
        Me.cmdConnect.UseVisualStyleBackColor = True
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(96, 85)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(121, 20)
        Me.txtPassword.TabIndex = 5
        '
        'txtLogin
        '
        Me.txtLogin.Location = New System.Drawing.Point(96, 49)
        Me.txtLogin.Name = "txtLogin"
        Me.txtLogin.Size = New System.Drawing.Size(121, 20)
        Me.txtLogin.TabIndex = 3
        Me.txtLogin.Text = "TopUser"
        '
        'txtIP
        '
        Me.txtIP.Location = New System.Drawing.Point(96, 16)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(121, 20)
        Me.txtIP.TabIndex = 1
        Me.txtIP.Text = "localhost"
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(6, 88)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblPassword.TabIndex = 4
        Me.lblPassword.Text = "Password"
        '
        'lblLogin
        '
        Me.lblLogin.AutoSize = True
        Me.lblLogin.Location = New System.Drawing.Point(6, 52)
        Me.lblLogin.Name = "lblLogin"
        Me.lblLogin.Size = New System.Drawing.Size(33, 13)
        Me.lblLogin.TabIndex = 2
        Me.lblLogin.Text = "Login"
        '
        'lblIP
        '
        Me.lblIP.AutoSize = True
        Me.lblIP.Location = New System.Drawing.Point(6, 19)
        Me.lblIP.Name = "lblIP"
        Me.lblIP.Size = New System.Drawing.Size(17, 13)
        Me.lblIP.TabIndex = 0
        Me.lblIP.Text = "IP"
        '
        'gbClientProfile
        '
        Me.gbClientProfile.Controls.Add(Me.cboClients)
        Me.gbClientProfile.Controls.Add(Me.cboFiscalYears)
        Me.gbClientProfile.Controls.Add(Me.lblClients)
        Me.gbClientProfile.Controls.Add(Me.lblFiscalYear)
        Me.gbClientProfile.Location = New System.Drawing.Point(3, 161)
        Me.gbClientProfile.Name = "gbClientProfile"
        Me.gbClientProfile.Size = New System.Drawing.Size(227, 85)
        Me.gbClientProfile.TabIndex = 1
        Me.gbClientProfile.TabStop = False
        Me.gbClientProfile.Text = "ClientProfile"
        '
        'cboClients
        '
        Me.cboClients.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboClients.FormattingEnabled = True
        Me.cboClients.Location = New System.Drawing.Point(96, 19)
        Me.cboClients.Name = "cboClients"
        Me.cboClients.Size = New System.Drawing.Size(121, 21)
        Me.cboClients.TabIndex = 1
        '
        'cboFiscalYears
        '
        Me.cboFiscalYears.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFiscalYears.FormattingEnabled = True
        Me.cboFiscalYears.Location = New System.Drawing.Point(96, 54)
        Me.cboFiscalYears.Name = "cboFiscalYears"
        Me.cboFiscalYears.Size = New System.Drawing.Size(121, 21)
        Me.cboFiscalYears.TabIndex = 3
        '
        'lblClients
        '
        Me.lblClients.AutoSize = True
        Me.lblClients.Location = New System.Drawing.Point(6, 22)
        Me.lblClients.Name = "lblClients"
        Me.lblClients.Size = New System.Drawing.Size(33, 13)
        Me.lblClients.TabIndex = 0
        Me.lblClients.Text = "Client"
        '
        'lblFiscalYear
        '
        Me.lblFiscalYear.AutoSize = True
        Me.lblFiscalYear.Location = New System.Drawing.Point(6, 57)
        Me.lblFiscalYear.Name = "lblFiscalYear"
        Me.lblFiscalYear.Size = New System.Drawing.Size(56, 13)
        Me.lblFiscalYear.TabIndex = 2
        Me.lblFiscalYear.Text = "FiscalYear"
        '
        'TopalLoginBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.gbClientProfile)
        Me.Controls.Add(Me.gbConnect)
        Me.Name = "TopalLoginBox"
        Me.Size = New System.Drawing.Size(237, 253)
        Me.gbConnect.ResumeLayout(False)
        Me.gbConnect.PerformLayout()
        Me.gbClientProfile.ResumeLayout(False)
        Me.gbClientProfile.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
