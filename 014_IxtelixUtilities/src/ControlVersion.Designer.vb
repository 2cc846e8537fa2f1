<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ControlVersion
    Inherits System.Windows.Forms.UserControl

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.txtPrdBuild = New System.Windows.Forms.TextBox()
        Me.VersionBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.txtPrdMinor = New System.Windows.Forms.TextBox()
        Me.txtPrdMajor = New System.Windows.Forms.TextBox()
        Me.txtPrdRevision = New System.Windows.Forms.TextBox()
        TableLayoutPanel1.SuspendLayout()
        CType(Me.VersionBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        TableLayoutPanel1.ColumnCount = 4
        TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        TableLayoutPanel1.Controls.Add(Me.txtPrdBuild, 2, 0)
        TableLayoutPanel1.Controls.Add(Me.txtPrdMinor, 1, 0)
        TableLayoutPanel1.Controls.Add(Me.txtPrdMajor, 0, 0)
        TableLayoutPanel1.Controls.Add(Me.txtPrdRevision, 3, 0)
        TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 1
        TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        TableLayoutPanel1.Size = New System.Drawing.Size(220, 21)
        TableLayoutPanel1.TabIndex = 0
        '
        'txtPrdBuild
        '
        Me.txtPrdBuild.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPrdBuild.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.VersionBindingSource, "Build", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtPrdBuild.Location = New System.Drawing.Point(113, 0)
        Me.txtPrdBuild.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.txtPrdBuild.Name = "txtPrdBuild"
        Me.txtPrdBuild.Size = New System.Drawing.Size(49, 20)
        Me.txtPrdBuild.TabIndex = 2
        '
        'VersionBindingSource
        '
        Me.VersionBindingSource.DataSource = GetType(Version)
        '
        'txtPrdMinor
        '
        Me.txtPrdMinor.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPrdMinor.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.VersionBindingSource, "Minor", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtPrdMinor.Location = New System.Drawing.Point(58, 0)
        Me.txtPrdMinor.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.txtPrdMinor.Name = "txtPrdMinor"
        Me.txtPrdMinor.Size = New System.Drawing.Size(49, 20)
        Me.txtPrdMinor.TabIndex = 1
        '
        'txtPrdMajor
        '
        Me.txtPrdMajor.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPrdMajor.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.VersionBindingSource, "Major", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtPrdMajor.Location = New System.Drawing.Point(3, 0)
        Me.txtPrdMajor.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.txtPrdMajor.Name = "txtPrdMajor"
        Me.txtPrdMajor.Size = New System.Drawing.Size(49, 20)
        Me.txtPrdMajor.TabIndex = 0
        '
        'txtPrdRevision
        '
        Me.txtPrdRevision.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPrdRevision.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.VersionBindingSource, "Revision", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtPrdRevision.Location = New System.Drawing.Point(168, 0)
        Me.txtPrdRevision.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.txtPrdRevision.Name = "txtPrdRevision"
        Me.txtPrdRevision.Size = New System.Drawing.Size(49, 20)
        Me.txtPrdRevision.TabIndex = 3
        '
        'ControlVersion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(TableLayoutPanel1)
        Me.Margin = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.Name = "ControlVersion"
        Me.Size = New System.Drawing.Size(220, 21)
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        CType(Me.VersionBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents txtPrdMajor As TextBox
    Private WithEvents txtPrdMinor As TextBox
    Private WithEvents txtPrdBuild As TextBox
    Private WithEvents txtPrdRevision As TextBox
    Private WithEvents VersionBindingSource As BindingSource
End Class
