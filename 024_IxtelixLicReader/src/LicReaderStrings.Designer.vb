'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Public Class LicReaderStrings

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Sub New()
        MyBase.New
    End Sub

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ixtelix.LicReader.LicReaderStrings", GetType(LicReaderStrings).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property

    Public Shared ReadOnly Property BtnClose() As String
        Get
            Return ResourceManager.GetString("BtnClose", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BtnCloseWindow() As String
        Get
            Return ResourceManager.GetString("BtnCloseWindow", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BtnOk() As String
        Get
            Return ResourceManager.GetString("BtnOk", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BtnOpenNewLicense() As String
        Get
            Return ResourceManager.GetString("BtnOpenNewLicense", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CheckBoxIsDemoVersion() As String
        Get
            Return ResourceManager.GetString("CheckBoxIsDemoVersion", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CheckBoxIsSubscription() As String
        Get
            Return ResourceManager.GetString("CheckBoxIsSubscription", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CheckBoxIsTSLicense() As String
        Get
            Return ResourceManager.GetString("CheckBoxIsTSLicense", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderAdditionalInformation() As String
        Get
            Return ResourceManager.GetString("ColHeaderAdditionalInformation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderCode() As String
        Get
            Return ResourceManager.GetString("ColHeaderCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderName() As String
        Get
            Return ResourceManager.GetString("ColHeaderName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderUserQuantity() As String
        Get
            Return ResourceManager.GetString("ColHeaderUserQuantity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderValidUntil() As String
        Get
            Return ResourceManager.GetString("ColHeaderValidUntil", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrLicenseCopyingFailed() As String
        Get
            Return ResourceManager.GetString("ErrLicenseCopyingFailed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GrpBoxModules() As String
        Get
            Return ResourceManager.GetString("GrpBoxModules", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GrpBoxValiditySettings() As String
        Get
            Return ResourceManager.GetString("GrpBoxValiditySettings", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgDemoVersionHasExpired() As String
        Get
            Return ResourceManager.GetString("MsgDemoVersionHasExpired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgErrorInvalidLicenseFile() As String
        Get
            Return ResourceManager.GetString("MsgErrorInvalidLicenseFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgErrorReadingLicenseFile() As String
        Get
            Return ResourceManager.GetString("MsgErrorReadingLicenseFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgIncorrectVersionForLicense() As String
        Get
            Return ResourceManager.GetString("MsgIncorrectVersionForLicense", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgLicenseExpired() As String
        Get
            Return ResourceManager.GetString("MsgLicenseExpired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgLicenseExpiredApplicationWillRunUntil() As String
        Get
            Return ResourceManager.GetString("MsgLicenseExpiredApplicationWillRunUntil", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgLicenseExpiresIn() As String
        Get
            Return ResourceManager.GetString("MsgLicenseExpiresIn", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgLicenseNotValidForProgram() As String
        Get
            Return ResourceManager.GetString("MsgLicenseNotValidForProgram", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgLicExpiredViewOnlyExecution() As String
        Get
            Return ResourceManager.GetString("MsgLicExpiredViewOnlyExecution", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgModuleValidtyPeriodExpired() As String
        Get
            Return ResourceManager.GetString("MsgModuleValidtyPeriodExpired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgVersionNotSupportedReadOnlyExecution() As String
        Get
            Return ResourceManager.GetString("MsgVersionNotSupportedReadOnlyExecution", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ODlgFilterLicenseFile() As String
        Get
            Return ResourceManager.GetString("ODlgFilterLicenseFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleDemoExpired() As String
        Get
            Return ResourceManager.GetString("TitleDemoExpired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleFileError() As String
        Get
            Return ResourceManager.GetString("TitleFileError", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleIncorretVersion() As String
        Get
            Return ResourceManager.GetString("TitleIncorretVersion", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleLicenseExpired() As String
        Get
            Return ResourceManager.GetString("TitleLicenseExpired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleLicenseExtensionPeriod() As String
        Get
            Return ResourceManager.GetString("TitleLicenseExtensionPeriod", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleLicenseIncompatibility() As String
        Get
            Return ResourceManager.GetString("TitleLicenseIncompatibility", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleLicenseInformation() As String
        Get
            Return ResourceManager.GetString("TitleLicenseInformation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleOpenLicenseFile() As String
        Get
            Return ResourceManager.GetString("TitleOpenLicenseFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockApplicationName() As String
        Get
            Return ResourceManager.GetString("TxtBlockApplicationName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockCustomerAddress() As String
        Get
            Return ResourceManager.GetString("TxtBlockCustomerAddress", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockCustomerName() As String
        Get
            Return ResourceManager.GetString("TxtBlockCustomerName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockDemoDays() As String
        Get
            Return ResourceManager.GetString("TxtBlockDemoDays", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockFromDate() As String
        Get
            Return ResourceManager.GetString("TxtBlockFromDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockFromVersion() As String
        Get
            Return ResourceManager.GetString("TxtBlockFromVersion", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockLicPath() As String
        Get
            Return ResourceManager.GetString("TxtBlockLicPath", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockReferenceNumber() As String
        Get
            Return ResourceManager.GetString("TxtBlockReferenceNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockResellerName() As String
        Get
            Return ResourceManager.GetString("TxtBlockResellerName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockToDate() As String
        Get
            Return ResourceManager.GetString("TxtBlockToDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockToVersion() As String
        Get
            Return ResourceManager.GetString("TxtBlockToVersion", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockTSServerNames() As String
        Get
            Return ResourceManager.GetString("TxtBlockTSServerNames", resourceCulture)
        End Get
    End Property
End Class
