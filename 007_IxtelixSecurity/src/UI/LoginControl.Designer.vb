Namespace UI
  <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
  Partial Class LoginControl
    Inherits System.Windows.Forms.UserControl

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
      MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LoginControl))
      Me.ControlCesFileGroup1 = New Ixtelix.Security.UI.ControlCesFileGroup()
      Me.ControlLoginGroup1 = New Ixtelix.Security.UI.ControlLoginGroup()
      Me.lblTitle = New System.Windows.Forms.Label()
      Me.lblCopyright2 = New System.Windows.Forms.Label()
      Me.lblCopyright1 = New System.Windows.Forms.Label()
      Me.SuspendLayout()
      '
      'ControlCesFileGroup1
      '
      Me.ControlCesFileGroup1.BackColor = System.Drawing.Color.Transparent
      resources.ApplyResources(Me.ControlCesFileGroup1, "ControlCesFileGroup1")
      Me.ControlCesFileGroup1.MaximumSize = New System.Drawing.Size(460, 95)
      Me.ControlCesFileGroup1.MinimumSize = New System.Drawing.Size(460, 95)
      Me.ControlCesFileGroup1.Name = "ControlCesFileGroup1"
      '
      'ControlLoginGroup1
      '
      Me.ControlLoginGroup1.BackColor = System.Drawing.Color.Transparent
      resources.ApplyResources(Me.ControlLoginGroup1, "ControlLoginGroup1")
      Me.ControlLoginGroup1.MaximumSize = New System.Drawing.Size(460, 95)
      Me.ControlLoginGroup1.MinimumSize = New System.Drawing.Size(460, 95)
      Me.ControlLoginGroup1.Name = "ControlLoginGroup1"
      '
      'lblTitle
      '
      resources.ApplyResources(Me.lblTitle, "lblTitle")
      Me.lblTitle.BackColor = System.Drawing.Color.Transparent
      Me.lblTitle.Name = "lblTitle"
      '
      'lblCopyright2
      '
      resources.ApplyResources(Me.lblCopyright2, "lblCopyright2")
      Me.lblCopyright2.BackColor = System.Drawing.Color.Transparent
      Me.lblCopyright2.ForeColor = System.Drawing.Color.Silver
      Me.lblCopyright2.Name = "lblCopyright2"
      '
      'lblCopyright1
      '
      resources.ApplyResources(Me.lblCopyright1, "lblCopyright1")
      Me.lblCopyright1.BackColor = System.Drawing.Color.Transparent
      Me.lblCopyright1.ForeColor = System.Drawing.Color.Silver
      Me.lblCopyright1.Name = "lblCopyright1"
      '
      'LoginControl
      '
      resources.ApplyResources(Me, "$this")
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.BackgroundImage = Symbols.Logoscreen_D
      Me.Controls.Add(Me.lblCopyright1)
      Me.Controls.Add(Me.lblCopyright2)
      Me.Controls.Add(Me.lblTitle)
      Me.Controls.Add(Me.ControlLoginGroup1)
      Me.Controls.Add(Me.ControlCesFileGroup1)
      Me.MaximumSize = New System.Drawing.Size(512, 338)
      Me.MinimumSize = New System.Drawing.Size(512, 338)
      Me.Name = "LoginControl"
      Me.ResumeLayout(False)
      Me.PerformLayout()

    End Sub

#Region "Controls"

    Private WithEvents ControlCesFileGroup1 As Ixtelix.Security.UI.ControlCesFileGroup

    Private WithEvents ControlLoginGroup1 As Ixtelix.Security.UI.ControlLoginGroup

    Private WithEvents lblTitle As Label

#Region "Copyright"

    Private WithEvents lblCopyright2 As Label

    Private WithEvents lblCopyright1 As Label

#End Region

#End Region

  End Class
End Namespace
