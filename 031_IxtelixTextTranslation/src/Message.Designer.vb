<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Message
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Message))
        Me.cb_1 = New System.Windows.Forms.Button()
        Me.cb_2 = New System.Windows.Forms.Button()
        Me.cb_3 = New System.Windows.Forms.Button()
        Me.cb_4 = New System.Windows.Forms.Button()
        Me.cb_5 = New System.Windows.Forms.Button()
        Me.tbx_Message = New System.Windows.Forms.TextBox()
        Me.p_icon = New System.Windows.Forms.PictureBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.p_icon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cb_1
        '
        Me.cb_1.AutoSize = True
        Me.cb_1.Location = New System.Drawing.Point(11, 136)
        Me.cb_1.Name = "cb_1"
        Me.cb_1.Size = New System.Drawing.Size(70, 27)
        Me.cb_1.TabIndex = 0
        Me.cb_1.UseVisualStyleBackColor = True
        '
        'cb_2
        '
        Me.cb_2.AutoSize = True
        Me.cb_2.Location = New System.Drawing.Point(87, 136)
        Me.cb_2.Name = "cb_2"
        Me.cb_2.Size = New System.Drawing.Size(70, 27)
        Me.cb_2.TabIndex = 1
        Me.cb_2.UseVisualStyleBackColor = True
        '
        'cb_3
        '
        Me.cb_3.AutoSize = True
        Me.cb_3.Location = New System.Drawing.Point(163, 136)
        Me.cb_3.Name = "cb_3"
        Me.cb_3.Size = New System.Drawing.Size(70, 27)
        Me.cb_3.TabIndex = 2
        Me.cb_3.UseVisualStyleBackColor = True
        '
        'cb_4
        '
        Me.cb_4.AutoSize = True
        Me.cb_4.Location = New System.Drawing.Point(239, 136)
        Me.cb_4.Name = "cb_4"
        Me.cb_4.Size = New System.Drawing.Size(70, 27)
        Me.cb_4.TabIndex = 3
        Me.cb_4.UseVisualStyleBackColor = True
        '
        'cb_5
        '
        Me.cb_5.AutoSize = True
        Me.cb_5.Location = New System.Drawing.Point(315, 136)
        Me.cb_5.Name = "cb_5"
        Me.cb_5.Size = New System.Drawing.Size(70, 27)
        Me.cb_5.TabIndex = 4
        Me.cb_5.UseVisualStyleBackColor = True
        '
        'tbx_Message
        '
        Me.tbx_Message.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tbx_Message.Location = New System.Drawing.Point(66, 24)
        Me.tbx_Message.Multiline = True
        Me.tbx_Message.Name = "tbx_Message"
        Me.tbx_Message.ReadOnly = True
        Me.tbx_Message.Size = New System.Drawing.Size(312, 106)
        Me.tbx_Message.TabIndex = 7
        '
        'p_icon
        '
        Me.p_icon.Image = CType(resources.GetObject("p_icon.Image"), System.Drawing.Image)
        Me.p_icon.Location = New System.Drawing.Point(19, 17)
        Me.p_icon.Name = "p_icon"
        Me.p_icon.Size = New System.Drawing.Size(35, 35)
        Me.p_icon.TabIndex = 9
        Me.p_icon.TabStop = False
        '
        'Timer1
        '
        '
        'Message
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(390, 170)
        Me.Controls.Add(Me.p_icon)
        Me.Controls.Add(Me.tbx_Message)
        Me.Controls.Add(Me.cb_5)
        Me.Controls.Add(Me.cb_4)
        Me.Controls.Add(Me.cb_3)
        Me.Controls.Add(Me.cb_2)
        Me.Controls.Add(Me.cb_1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Message"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.p_icon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cb_1 As Button
    Friend WithEvents cb_2 As Button
    Friend WithEvents cb_3 As Button
    Friend WithEvents cb_4 As Button
    Friend WithEvents cb_5 As Button
    Friend WithEvents tbx_Message As TextBox
    Friend WithEvents p_icon As PictureBox
    Friend WithEvents Timer1 As Timer
End Class
