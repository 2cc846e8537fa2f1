Namespace UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormLoginWindow
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormLoginWindow))
        Me.LoginControl = New Ixtelix.Security.UI.LoginControl()
        Me.SuspendLayout()
        '
        'LoginControl
        '
        resources.ApplyResources(Me.LoginControl, "LoginControl")
        Me.LoginControl.MaximumSize = New System.Drawing.Size(512, 338)
        Me.LoginControl.MinimumSize = New System.Drawing.Size(512, 338)
        Me.LoginControl.Name = "LoginControl"
        '
        'FormLoginWindow
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.LoginControl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormLoginWindow"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents LoginControl As LoginControl
End Class
End Namespace
