<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Public Class LicenseCheckManagerStrings

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Sub New()
        MyBase.New()
    End Sub

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ixtelix.LicenseCheckManager.LicenseCheckManagerStrings", GetType(LicenseCheckManagerStrings).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property

    Public Shared ReadOnly Property BtnAccept() As String
        Get
            Return ResourceManager.GetString("BtnAccept", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BtnActivateModule() As String
        Get
            Return ResourceManager.GetString("BtnActivateModule", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BtnCancel() As String
        Get
            Return ResourceManager.GetString("BtnCancel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BtnDeactivateModule() As String
        Get
            Return ResourceManager.GetString("BtnDeactivateModule", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BtnOpenNewLicense() As String
        Get
            Return ResourceManager.GetString("BtnOpenNewLicense", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BtnSaveChanges() As String
        Get
            Return ResourceManager.GetString("BtnSaveChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderAcvateModule() As String
        Get
            Return ResourceManager.GetString("ColHeaderAcvateModule", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderAvailableQuantity() As String
        Get
            Return ResourceManager.GetString("ColHeaderAvailableQuantity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderDeviceID() As String
        Get
            Return ResourceManager.GetString("ColHeaderDeviceID", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderDeviceName() As String
        Get
            Return ResourceManager.GetString("ColHeaderDeviceName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderModuleCode() As String
        Get
            Return ResourceManager.GetString("ColHeaderModuleCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderModuleName() As String
        Get
            Return ResourceManager.GetString("ColHeaderModuleName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderTimesActivated() As String
        Get
            Return ResourceManager.GetString("ColHeaderTimesActivated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColHeaderUserName() As String
        Get
            Return ResourceManager.GetString("ColHeaderUserName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColUserID() As String
        Get
            Return ResourceManager.GetString("ColUserID", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GrpBoxActivatedModules() As String
        Get
            Return ResourceManager.GetString("GrpBoxActivatedModules", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GrpBoxFreeLicenses() As String
        Get
            Return ResourceManager.GetString("GrpBoxFreeLicenses", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgActivatedModuleWillBeDeregistered() As String
        Get
            Return ResourceManager.GetString("MsgActivatedModuleWillBeDeregistered", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgApplicationNeedsRestartToApplyLicense() As String
        Get
            Return ResourceManager.GetString("MsgApplicationNeedsRestartToApplyLicense", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgCancel01NonSavedChanges() As String
        Get
            Return ResourceManager.GetString("MsgCancel01NonSavedChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgCancel02NonSavedChanges() As String
        Get
            Return ResourceManager.GetString("MsgCancel02NonSavedChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgCancel03NonSavedChanges() As String
        Get
            Return ResourceManager.GetString("MsgCancel03NonSavedChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgCancel04NonSavedChanges() As String
        Get
            Return ResourceManager.GetString("MsgCancel04NonSavedChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgCancel05NonSavedChanges() As String
        Get
            Return ResourceManager.GetString("MsgCancel05NonSavedChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgDemoLicFoundWithNonDemo() As String
        Get
            Return ResourceManager.GetString("MsgDemoLicFoundWithNonDemo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgDiscardChangesMade() As String
        Get
            Return ResourceManager.GetString("MsgDiscardChangesMade", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgInvalidAddModule() As String
        Get
            Return ResourceManager.GetString("MsgInvalidAddModule", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgInvalidServerLicense() As String
        Get
            Return ResourceManager.GetString("MsgInvalidServerLicense", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgLicDeletionLimitExceeded() As String
        Get
            Return ResourceManager.GetString("MsgLicDeletionLimitExceeded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgLicenseMissingCustomerIdentifier() As String
        Get
            Return ResourceManager.GetString("MsgLicenseMissingCustomerIdentifier", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgLicenseMissingReferenceNumber() As String
        Get
            Return ResourceManager.GetString("MsgLicenseMissingReferenceNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgLicenseNotValidForProgram() As String
        Get
            Return ResourceManager.GetString("MsgLicenseNotValidForProgram", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgMaxModuleActivation() As String
        Get
            Return ResourceManager.GetString("MsgMaxModuleActivation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgNewLicenseWithDifferentCustomer() As String
        Get
            Return ResourceManager.GetString("MsgNewLicenseWithDifferentCustomer", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgNewLicenseWithDifferentCustomerFound() As String
        Get
            Return ResourceManager.GetString("MsgNewLicenseWithDifferentCustomerFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgNewProgramLicense() As String
        Get
            Return ResourceManager.GetString("MsgNewProgramLicense", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgNonSavedChangesExist() As String
        Get
            Return ResourceManager.GetString("MsgNonSavedChangesExist", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgOpenedLicensePathMissing() As String
        Get
            Return ResourceManager.GetString("MsgOpenedLicensePathMissing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgPasswordRequiredText() As String
        Get
            Return ResourceManager.GetString("MsgPasswordRequiredText", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleActivatedModulesWindow() As String
        Get
            Return ResourceManager.GetString("TitleActivatedModulesWindow", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleDemoLicenseFound() As String
        Get
            Return ResourceManager.GetString("TitleDemoLicenseFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleDifferentCustomerForLicense() As String
        Get
            Return ResourceManager.GetString("TitleDifferentCustomerForLicense", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleDiscardChanges() As String
        Get
            Return ResourceManager.GetString("TitleDiscardChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleInValidDevice() As String
        Get
            Return ResourceManager.GetString("TitleInValidDevice", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleInvalidRegisteredModule() As String
        Get
            Return ResourceManager.GetString("TitleInvalidRegisteredModule", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleLicenseCopyingFailed() As String
        Get
            Return ResourceManager.GetString("TitleLicenseCopyingFailed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleLicenseIncompatibility() As String
        Get
            Return ResourceManager.GetString("TitleLicenseIncompatibility", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleLicenseMissingCustomerId() As String
        Get
            Return ResourceManager.GetString("TitleLicenseMissingCustomerId", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleLicenseMissingReferenceNumber() As String
        Get
            Return ResourceManager.GetString("TitleLicenseMissingReferenceNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleLicenseReadingFailed() As String
        Get
            Return ResourceManager.GetString("TitleLicenseReadingFailed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleMaxQuantityActivations() As String
        Get
            Return ResourceManager.GetString("TitleMaxQuantityActivations", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleNewLicenseRegistered() As String
        Get
            Return ResourceManager.GetString("TitleNewLicenseRegistered", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleNewLicRegistration() As String
        Get
            Return ResourceManager.GetString("TitleNewLicRegistration", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleOpenLicenseFile() As String
        Get
            Return ResourceManager.GetString("TitleOpenLicenseFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitlePasswordRequired() As String
        Get
            Return ResourceManager.GetString("TitlePasswordRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleUnsavedChanges() As String
        Get
            Return ResourceManager.GetString("TitleUnsavedChanges", resourceCulture)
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

    Public Shared ReadOnly Property TxtBlockDeviceID() As String
        Get
            Return ResourceManager.GetString("TxtBlockDeviceID", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockDeviceName() As String
        Get
            Return ResourceManager.GetString("TxtBlockDeviceName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockLicPath() As String
        Get
            Return ResourceManager.GetString("TxtBlockLicPath", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockPassword() As String
        Get
            Return ResourceManager.GetString("TxtBlockPassword", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtBlockResellerName() As String
        Get
            Return ResourceManager.GetString("TxtBlockResellerName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtTSAndServerNames() As String
        Get
            Return ResourceManager.GetString("TxtTSAndServerNames", resourceCulture)
        End Get
    End Property
End Class
