<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ControlProductInfo
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim lblProductVersionText As System.Windows.Forms.Label
    Dim lblFileVersionText As System.Windows.Forms.Label
    Dim lblRevision As System.Windows.Forms.Label
    Dim lblBuild As System.Windows.Forms.Label
    Dim lblMinor As System.Windows.Forms.Label
    Dim lblMajor As System.Windows.Forms.Label
    Dim lblProductVersion As System.Windows.Forms.Label
    Dim lblFileVersion As System.Windows.Forms.Label
    Dim lblCompanyName As System.Windows.Forms.Label
    Dim lblProductName As System.Windows.Forms.Label
    Dim lblDescription As System.Windows.Forms.Label
    Dim lblCopyright As System.Windows.Forms.Label
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ControlProductInfo))
    Me.ProductInfoBindingSource = New System.Windows.Forms.BindingSource(Me.components)
    Me.grpProductInfo = New System.Windows.Forms.GroupBox()
    Me.cmdRevisionIncrease = New System.Windows.Forms.Button()
    Me.cmdBuildNumberIncrease = New System.Windows.Forms.Button()
    Me.grpVersions = New System.Windows.Forms.GroupBox()
    Me.vbxFileVersion = New Global.Ixtelix.Utilities.ControlVersion()
    Me.vbxProductVersion = New Global.Ixtelix.Utilities.ControlVersion()
    Me.txtCompanyName = New System.Windows.Forms.TextBox()
    Me.txtProductName = New System.Windows.Forms.TextBox()
    Me.txtDescription = New System.Windows.Forms.TextBox()
    Me.txtCopyright = New System.Windows.Forms.TextBox()
    Me.txtProductVersionText = New System.Windows.Forms.TextBox()
    Me.txtFileVersionText = New System.Windows.Forms.TextBox()
    Dim errProduct As System.Windows.Forms.ErrorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
    lblProductVersionText = New System.Windows.Forms.Label()
    lblFileVersionText = New System.Windows.Forms.Label()
    lblRevision = New System.Windows.Forms.Label()
    lblBuild = New System.Windows.Forms.Label()
    lblMinor = New System.Windows.Forms.Label()
    lblMajor = New System.Windows.Forms.Label()
    lblProductVersion = New System.Windows.Forms.Label()
    lblFileVersion = New System.Windows.Forms.Label()
    lblCompanyName = New System.Windows.Forms.Label()
    lblProductName = New System.Windows.Forms.Label()
    lblDescription = New System.Windows.Forms.Label()
    lblCopyright = New System.Windows.Forms.Label()
    CType(errProduct, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.ProductInfoBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.grpProductInfo.SuspendLayout()
    Me.grpVersions.SuspendLayout()
    Me.SuspendLayout()
    '
    'errProduct
    '
    errProduct.ContainerControl = Me
    errProduct.DataSource = Me.ProductInfoBindingSource
    '
    'ProductInfoBindingSource
    '
    Me.ProductInfoBindingSource.DataSource = GetType(Global.Ixtelix.Utilities.ProductInfo)
    '
    'grpProductInfo
    '
    Me.grpProductInfo.Controls.Add(Me.cmdRevisionIncrease)
    Me.grpProductInfo.Controls.Add(Me.cmdBuildNumberIncrease)
    Me.grpProductInfo.Controls.Add(lblProductVersionText)
    Me.grpProductInfo.Controls.Add(lblFileVersionText)
    Me.grpProductInfo.Controls.Add(Me.grpVersions)
    Me.grpProductInfo.Controls.Add(lblCompanyName)
    Me.grpProductInfo.Controls.Add(Me.txtCompanyName)
    Me.grpProductInfo.Controls.Add(Me.txtProductName)
    Me.grpProductInfo.Controls.Add(Me.txtDescription)
    Me.grpProductInfo.Controls.Add(Me.txtCopyright)
    Me.grpProductInfo.Controls.Add(Me.txtProductVersionText)
    Me.grpProductInfo.Controls.Add(Me.txtFileVersionText)
    Me.grpProductInfo.Controls.Add(lblProductName)
    Me.grpProductInfo.Controls.Add(lblDescription)
    Me.grpProductInfo.Controls.Add(lblCopyright)
    resources.ApplyResources(Me.grpProductInfo, "grpProductInfo")
    errProduct.SetIconAlignment(Me.grpProductInfo, CType(resources.GetObject("grpProductInfo.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    Me.grpProductInfo.Name = "grpProductInfo"
    Me.grpProductInfo.TabStop = False
    '
    'cmdRevisionIncrease
    '
    resources.ApplyResources(Me.cmdRevisionIncrease, "cmdRevisionIncrease")
    Me.cmdRevisionIncrease.Name = "cmdRevisionIncrease"
    Me.cmdRevisionIncrease.UseVisualStyleBackColor = True
    '
    'cmdBuildNumberIncrease
    '
    resources.ApplyResources(Me.cmdBuildNumberIncrease, "cmdBuildNumberIncrease")
    Me.cmdBuildNumberIncrease.Name = "cmdBuildNumberIncrease"
    Me.cmdBuildNumberIncrease.UseVisualStyleBackColor = True
    '
    'lblProductVersionText
    '
    resources.ApplyResources(lblProductVersionText, "lblProductVersionText")
    errProduct.SetIconAlignment(lblProductVersionText, CType(resources.GetObject("lblProductVersionText.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    lblProductVersionText.Name = "lblProductVersionText"
    '
    'lblFileVersionText
    '
    resources.ApplyResources(lblFileVersionText, "lblFileVersionText")
    errProduct.SetIconAlignment(lblFileVersionText, CType(resources.GetObject("lblFileVersionText.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    lblFileVersionText.Name = "lblFileVersionText"
    '
    'grpVersions
    '
    Me.grpVersions.Controls.Add(Me.vbxFileVersion)
    Me.grpVersions.Controls.Add(Me.vbxProductVersion)
    Me.grpVersions.Controls.Add(lblRevision)
    Me.grpVersions.Controls.Add(lblBuild)
    Me.grpVersions.Controls.Add(lblMinor)
    Me.grpVersions.Controls.Add(lblMajor)
    Me.grpVersions.Controls.Add(lblProductVersion)
    Me.grpVersions.Controls.Add(lblFileVersion)
    errProduct.SetIconAlignment(Me.grpVersions, CType(resources.GetObject("grpVersions.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    resources.ApplyResources(Me.grpVersions, "grpVersions")
    Me.grpVersions.Name = "grpVersions"
    Me.grpVersions.TabStop = False
    '
    'vbxFileVersion
    '
    Me.vbxFileVersion.DataBindings.Add(New System.Windows.Forms.Binding("Version", Me.ProductInfoBindingSource, "FileVersion", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
    errProduct.SetIconAlignment(Me.vbxFileVersion, CType(resources.GetObject("vbxFileVersion.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    resources.ApplyResources(Me.vbxFileVersion, "vbxFileVersion")
    Me.vbxFileVersion.Name = "vbxFileVersion"
    '
    'vbxProductVersion
    '
    Me.vbxProductVersion.DataBindings.Add(New System.Windows.Forms.Binding("Version", Me.ProductInfoBindingSource, "ProductVersion", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
    errProduct.SetIconAlignment(Me.vbxProductVersion, CType(resources.GetObject("vbxProductVersion.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    resources.ApplyResources(Me.vbxProductVersion, "vbxProductVersion")
    Me.vbxProductVersion.Name = "vbxProductVersion"
    '
    'lblRevision
    '
    resources.ApplyResources(lblRevision, "lblRevision")
    lblRevision.Name = "lblRevision"
    '
    'lblBuild
    '
    resources.ApplyResources(lblBuild, "lblBuild")
    lblBuild.Name = "lblBuild"
    '
    'lblMinor
    '
    resources.ApplyResources(lblMinor, "lblMinor")
    lblMinor.Name = "lblMinor"
    '
    'lblMajor
    '
    resources.ApplyResources(lblMajor, "lblMajor")
    lblMajor.Name = "lblMajor"
    '
    'lblProductVersion
    '
    resources.ApplyResources(lblProductVersion, "lblProductVersion")
    errProduct.SetIconAlignment(lblProductVersion, CType(resources.GetObject("lblProductVersion.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    lblProductVersion.Name = "lblProductVersion"
    '
    'lblFileVersion
    '
    resources.ApplyResources(lblFileVersion, "lblFileVersion")
    errProduct.SetIconAlignment(lblFileVersion, CType(resources.GetObject("lblFileVersion.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    lblFileVersion.Name = "lblFileVersion"
    '
    'lblCompanyName
    '
    resources.ApplyResources(lblCompanyName, "lblCompanyName")
    errProduct.SetIconAlignment(lblCompanyName, CType(resources.GetObject("lblCompanyName.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    lblCompanyName.Name = "lblCompanyName"
    '
    'txtCompanyName
    '
    resources.ApplyResources(Me.txtCompanyName, "txtCompanyName")
    Me.txtCompanyName.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ProductInfoBindingSource, "CompanyName", True))
    errProduct.SetIconAlignment(Me.txtCompanyName, CType(resources.GetObject("txtCompanyName.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    Me.txtCompanyName.Name = "txtCompanyName"
    '
    'txtProductName
    '
    resources.ApplyResources(Me.txtProductName, "txtProductName")
    Me.txtProductName.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ProductInfoBindingSource, "Title", True))
    errProduct.SetIconAlignment(Me.txtProductName, CType(resources.GetObject("txtProductName.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    Me.txtProductName.Name = "txtProductName"
    '
    'txtDescription
    '
    resources.ApplyResources(Me.txtDescription, "txtDescription")
    Me.txtDescription.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ProductInfoBindingSource, "Description", True))
    errProduct.SetIconAlignment(Me.txtDescription, CType(resources.GetObject("txtDescription.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    Me.txtDescription.Name = "txtDescription"
    '
    'txtCopyright
    '
    resources.ApplyResources(Me.txtCopyright, "txtCopyright")
    Me.txtCopyright.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ProductInfoBindingSource, "Copyright", True))
    errProduct.SetIconAlignment(Me.txtCopyright, CType(resources.GetObject("txtCopyright.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    Me.txtCopyright.Name = "txtCopyright"
    '
    'txtProductVersionText
    '
    resources.ApplyResources(Me.txtProductVersionText, "txtProductVersionText")
    Me.txtProductVersionText.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ProductInfoBindingSource, "ProductVersionString", True))
    errProduct.SetIconAlignment(Me.txtProductVersionText, CType(resources.GetObject("txtProductVersionText.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    Me.txtProductVersionText.Name = "txtProductVersionText"
    '
    'txtFileVersionText
    '
    resources.ApplyResources(Me.txtFileVersionText, "txtFileVersionText")
    Me.txtFileVersionText.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ProductInfoBindingSource, "FileVersionString", True))
    errProduct.SetIconAlignment(Me.txtFileVersionText, CType(resources.GetObject("txtFileVersionText.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    Me.txtFileVersionText.Name = "txtFileVersionText"
    '
    'lblProductName
    '
    resources.ApplyResources(lblProductName, "lblProductName")
    errProduct.SetIconAlignment(lblProductName, CType(resources.GetObject("lblProductName.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    lblProductName.Name = "lblProductName"
    '
    'lblDescription
    '
    resources.ApplyResources(lblDescription, "lblDescription")
    errProduct.SetIconAlignment(lblDescription, CType(resources.GetObject("lblDescription.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    lblDescription.Name = "lblDescription"
    '
    'lblCopyright
    '
    resources.ApplyResources(lblCopyright, "lblCopyright")
    errProduct.SetIconAlignment(lblCopyright, CType(resources.GetObject("lblCopyright.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    lblCopyright.Name = "lblCopyright"
    '
    'ControlProductInfo
    '
    resources.ApplyResources(Me, "$this")
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.grpProductInfo)
    errProduct.SetIconAlignment(Me, CType(resources.GetObject("$this.IconAlignment"), System.Windows.Forms.ErrorIconAlignment))
    Me.Name = "ControlProductInfo"
    CType(errProduct, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.ProductInfoBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
    Me.grpProductInfo.ResumeLayout(False)
    Me.grpProductInfo.PerformLayout()
    Me.grpVersions.ResumeLayout(False)
    Me.grpVersions.PerformLayout()
    Me.ResumeLayout(False)

End Sub

    Private WithEvents grpProductInfo As GroupBox
    Private WithEvents grpVersions As GroupBox
    Private WithEvents txtCompanyName As TextBox
    Private WithEvents txtProductName As TextBox
    Private WithEvents txtDescription As TextBox
    Private WithEvents txtCopyright As TextBox
    Private WithEvents txtProductVersionText As TextBox
    Private WithEvents txtFileVersionText As TextBox
    Private WithEvents ProductInfoBindingSource As BindingSource
    Private WithEvents vbxProductVersion As ControlVersion
    Private WithEvents vbxFileVersion As ControlVersion
    Private WithEvents cmdBuildNumberIncrease As Button
    Private WithEvents cmdRevisionIncrease As System.Windows.Forms.Button
End Class
