Option Strict On
Option Explicit On

Imports System


'''<summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Public Class GlobalStrings

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ixtelix.DBExpImp.Api.GlobalStrings", GetType(GlobalStrings).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property

    Public Shared ReadOnly Property ApplyingFilter() As String
        Get
            Return ResourceManager.GetString("ApplyingFilter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AreYouReallyWantToClose() As String
        Get
            Return ResourceManager.GetString("AreYouReallyWantToClose", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ArgExNoValidArraySize() As String
        Get
            Return ResourceManager.GetString("ArgExNoValidArraySize", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ArgExNoValidArraySize16() As String
        Get
            Return ResourceManager.GetString("ArgExNoValidArraySize16", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ArgExNoValidArraySize8() As String
        Get
            Return ResourceManager.GetString("ArgExNoValidArraySize8", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ArgExNoValidArraySize9() As String
        Get
            Return ResourceManager.GetString("ArgExNoValidArraySize9", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ArgumentIsNullOrEmpty() As String
        Get
            Return ResourceManager.GetString("ArgumentIsNullOrEmpty", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Cancel() As String
        Get
            Return ResourceManager.GetString("Cancel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Closing() As String
        Get
            Return ResourceManager.GetString("Closing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColOptCode2Info() As String
        Get
            Return ResourceManager.GetString("ColOptCode2Info", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColOptCode2Label() As String
        Get
            Return ResourceManager.GetString("ColOptCode2Label", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CopyingDirectories() As String
        Get
            Return ResourceManager.GetString("CopyingDirectories", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CopyingFiles() As String
        Get
            Return ResourceManager.GetString("CopyingFiles", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreatingZipFile() As String
        Get
            Return ResourceManager.GetString("CreatingZipFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DeletingTemporaryFiles() As String
        Get
            Return ResourceManager.GetString("DeletingTemporaryFiles", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DirectoryDoesNotExist() As String
        Get
            Return ResourceManager.GetString("DirectoryDoesNotExist", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DoesNotHaveAPrimaryKey() As String
        Get
            Return ResourceManager.GetString("DoesNotHaveAPrimaryKey", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property EnterAValidNumber() As String
        Get
            Return ResourceManager.GetString("EnterAValidNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrCanNotReadHeader() As String
        Get
            Return ResourceManager.GetString("ErrCanNotReadHeader", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrConvertFieldToDate() As String
        Get
            Return ResourceManager.GetString("ErrConvertFieldToDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrConvertFieldToInteger() As String
        Get
            Return ResourceManager.GetString("ErrConvertFieldToInteger", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrDirectoryNotFound() As String
        Get
            Return ResourceManager.GetString("ErrDirectoryNotFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrDumpFileNotFound() As String
        Get
            Return ResourceManager.GetString("ErrDumpFileNotFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrFileNotFound() As String
        Get
            Return ResourceManager.GetString("ErrFileNotFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrFilePathIsEmpty() As String
        Get
            Return ResourceManager.GetString("ErrFilePathIsEmpty", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrorInTheData_dmpFilePleaseCheckIfItIsNotEncrypted() As String
        Get
            Return ResourceManager.GetString("ErrorInTheData_dmpFilePleaseCheckIfItIsNotEncrypted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ExpImpFileProgressControl_Header() As String
        Get
            Return ResourceManager.GetString("ExpImpFileProgressControl_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Export() As String
        Get
            Return ResourceManager.GetString("Export", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ExportedSuccessfully() As String
        Get
            Return ResourceManager.GetString("ExportedSuccessfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ExportingTable() As String
        Get
            Return ResourceManager.GetString("ExportingTable", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FileDoesNotExist() As String
        Get
            Return ResourceManager.GetString("FileDoesNotExist", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FileLineNumber() As String
        Get
            Return ResourceManager.GetString("FileLineNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FileNameToBeExportedIsMissing() As String
        Get
            Return ResourceManager.GetString("FileNameToBeExportedIsMissing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FoundTables() As String
        Get
            Return ResourceManager.GetString("FoundTables", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HelpText() As String
        Get
            Return ResourceManager.GetString("HelpText", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImpProgressControl_Title() As String
        Get
            Return ResourceManager.GetString("ImpProgressControl_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Import() As String
        Get
            Return ResourceManager.GetString("Import", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImportCancelling() As String
        Get
            Return ResourceManager.GetString("ImportCancelling", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImportContent() As String
        Get
            Return ResourceManager.GetString("ImportContent", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImportContent2() As String
        Get
            Return ResourceManager.GetString("ImportContent2", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImportContentTitle() As String
        Get
            Return ResourceManager.GetString("ImportContentTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImportTime() As String
        Get
            Return ResourceManager.GetString("ImportTime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Import_Confirmation() As String
        Get
            Return ResourceManager.GetString("Import_Confirmation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImportedSuccessfully() As String
        Get
            Return ResourceManager.GetString("ImportedSuccessfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImportingTable() As String
        Get
            Return ResourceManager.GetString("ImportingTable", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IncorrectArgument() As String
        Get
            Return ResourceManager.GetString("IncorrectArgument", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InfoImportAdditionalContent1() As String
        Get
            Return ResourceManager.GetString("InfoImportAdditionalContent1", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InfoImportAdditionalContent2() As String
        Get
            Return ResourceManager.GetString("InfoImportAdditionalContent2", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InfoImportContent1() As String
        Get
            Return ResourceManager.GetString("InfoImportContent1", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InfoImportContent2() As String
        Get
            Return ResourceManager.GetString("InfoImportContent2", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InsertATableToStartTheExport() As String
        Get
            Return ResourceManager.GetString("InsertATableToStartTheExport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Logo() As String
        Get
            Return ResourceManager.GetString("Logo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgDBFull() As String
        Get
            Return ResourceManager.GetString("MsgDBFull", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgImportCancelFail() As String
        Get
            Return ResourceManager.GetString("MsgImportCancelFail", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgImportUnsuccessful() As String
        Get
            Return ResourceManager.GetString("MsgImportUnsuccessful", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTimeOutException() As String
        Get
            Return ResourceManager.GetString("MsgTimeOutException", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotConnectedTheDatabaseCheckTheFollowingSettings() As String
        Get
            Return ResourceManager.GetString("NotConnectedTheDatabaseCheckTheFollowingSettings", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotSpecified() As String
        Get
            Return ResourceManager.GetString("NotSpecified", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OboOptCode2Info() As String
        Get
            Return ResourceManager.GetString("OboOptCode2Info", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OboOptCode2Label() As String
        Get
            Return ResourceManager.GetString("OboOptCode2Label", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OptCode0FullDB() As String
        Get
            Return ResourceManager.GetString("OptCode0FullDB", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OptCode1Client() As String
        Get
            Return ResourceManager.GetString("OptCode1Client", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OptCodeInfoNone() As String
        Get
            Return ResourceManager.GetString("OptCodeInfoNone", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ParametersIsNotNecessary() As String
        Get
            Return ResourceManager.GetString("ParametersIsNotNecessary", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PressAnyKeyToExit() As String
        Get
            Return ResourceManager.GetString("PressAnyKeyToExit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProgressBaseInfo() As String
        Get
            Return ResourceManager.GetString("ProgressBaseInfo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RptOptCode1Info() As String
        Get
            Return ResourceManager.GetString("RptOptCode1Info", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RptOptCode1Label() As String
        Get
            Return ResourceManager.GetString("RptOptCode1Label", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RptOptDefault() As String
        Get
            Return ResourceManager.GetString("RptOptDefault", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RptOptGrpInfo() As String
        Get
            Return ResourceManager.GetString("RptOptGrpInfo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RptOptGrpLabel() As String
        Get
            Return ResourceManager.GetString("RptOptGrpLabel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RptOptRptInfo() As String
        Get
            Return ResourceManager.GetString("RptOptRptInfo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RptOptRptLabel() As String
        Get
            Return ResourceManager.GetString("RptOptRptLabel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RptOptUserRpt() As String
        Get
            Return ResourceManager.GetString("RptOptUserRpt", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RptOptVariables() As String
        Get
            Return ResourceManager.GetString("RptOptVariables", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TheFollowingParametersAreMissing() As String
        Get
            Return ResourceManager.GetString("TheFollowingParametersAreMissing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UnZip() As String
        Get
            Return ResourceManager.GetString("UnZip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValidationTblNamesListFlavour5NoWhere() As String
        Get
            Return ResourceManager.GetString("ValidationTblNamesListFlavour5NoWhere", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValidationTblNamesListFlavour5NotExists() As String
        Get
            Return ResourceManager.GetString("ValidationTblNamesListFlavour5NotExists", resourceCulture)
        End Get
    End Property
End Class
