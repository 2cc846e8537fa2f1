'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Public Class RptSrvUIStrings

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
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
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ixtelix.ReportServer.UI.RptSrvUIStrings", GetType(RptSrvUIStrings).Assembly)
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

    Public Shared ReadOnly Property ErrorExportPathNotSpecified() As String
        Get
            Return ResourceManager.GetString("ErrorExportPathNotSpecified", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrorFileWasNotFound() As String
        Get
            Return ResourceManager.GetString("ErrorFileWasNotFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrorFileWasNotSaved() As String
        Get
            Return ResourceManager.GetString("ErrorFileWasNotSaved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrorReportServerManagerIsMissing() As String
        Get
            Return ResourceManager.GetString("ErrorReportServerManagerIsMissing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ErrorWhenLoadingAssembly() As String
        Get
            Return ResourceManager.GetString("ErrorWhenLoadingAssembly", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InfoAdminModeActive() As String
        Get
            Return ResourceManager.GetString("InfoAdminModeActive", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InfoNoDataLoaded() As String
        Get
            Return ResourceManager.GetString("InfoNoDataLoaded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuAddToFav() As String
        Get
            Return ResourceManager.GetString("MnuAddToFav", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuGrpAddToFavoriteAll() As String
        Get
            Return ResourceManager.GetString("MnuGrpAddToFavoriteAll", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuGrpDeleteGroup() As String
        Get
            Return ResourceManager.GetString("MnuGrpDeleteGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuGrpExport() As String
        Get
            Return ResourceManager.GetString("MnuGrpExport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuGrpImport() As String
        Get
            Return ResourceManager.GetString("MnuGrpImport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuGrpNewExternalCall() As String
        Get
            Return ResourceManager.GetString("MnuGrpNewExternalCall", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuGrpNewGroup() As String
        Get
            Return ResourceManager.GetString("MnuGrpNewGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuGrpNewReport() As String
        Get
            Return ResourceManager.GetString("MnuGrpNewReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuGrpNewReportWithoutFile() As String
        Get
            Return ResourceManager.GetString("MnuGrpNewReportWithoutFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuGrpPaste() As String
        Get
            Return ResourceManager.GetString("MnuGrpPaste", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuGrpRemoveFromFavoriteAll() As String
        Get
            Return ResourceManager.GetString("MnuGrpRemoveFromFavoriteAll", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuGrpRename() As String
        Get
            Return ResourceManager.GetString("MnuGrpRename", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuRemoveFromFav() As String
        Get
            Return ResourceManager.GetString("MnuRemoveFromFav", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuRptCopy() As String
        Get
            Return ResourceManager.GetString("MnuRptCopy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuRptDefinition() As String
        Get
            Return ResourceManager.GetString("MnuRptDefinition", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuRptDeleteRpt() As String
        Get
            Return ResourceManager.GetString("MnuRptDeleteRpt", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuRptExport() As String
        Get
            Return ResourceManager.GetString("MnuRptExport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuRptImport() As String
        Get
            Return ResourceManager.GetString("MnuRptImport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuRptOpen() As String
        Get
            Return ResourceManager.GetString("MnuRptOpen", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuRptProperties() As String
        Get
            Return ResourceManager.GetString("MnuRptProperties", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuRptRename() As String
        Get
            Return ResourceManager.GetString("MnuRptRename", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuTopAdminMode() As String
        Get
            Return ResourceManager.GetString("MnuTopAdminMode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuTopExportAll() As String
        Get
            Return ResourceManager.GetString("MnuTopExportAll", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuTopExportDefaultRpt() As String
        Get
            Return ResourceManager.GetString("MnuTopExportDefaultRpt", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuTopExportUserRpt() As String
        Get
            Return ResourceManager.GetString("MnuTopExportUserRpt", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuTopExportVariablesOnly() As String
        Get
            Return ResourceManager.GetString("MnuTopExportVariablesOnly", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuTopGroupsTranslate() As String
        Get
            Return ResourceManager.GetString("MnuTopGroupsTranslate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuTopImportAll() As String
        Get
            Return ResourceManager.GetString("MnuTopImportAll", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MnuTopMain() As String
        Get
            Return ResourceManager.GetString("MnuTopMain", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgErrFileNotFound() As String
        Get
            Return ResourceManager.GetString("MsgErrFileNotFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnDeleteGroupPermanently() As String
        Get
            Return ResourceManager.GetString("MsgQstnDeleteGroupPermanently", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnDeleteReportDefinitionPermanently() As String
        Get
            Return ResourceManager.GetString("MsgQstnDeleteReportDefinitionPermanently", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnDeleteThisFileAlso() As String
        Get
            Return ResourceManager.GetString("MsgQstnDeleteThisFileAlso", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnInsertGroupAsSubgroup() As String
        Get
            Return ResourceManager.GetString("MsgQstnInsertGroupAsSubgroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnOverwriteExistingReportFile() As String
        Get
            Return ResourceManager.GetString("MsgQstnOverwriteExistingReportFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnReallyDeleteValuesFormLine() As String
        Get
            Return ResourceManager.GetString("MsgQstnReallyDeleteValuesFormLine", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnReportFileNotFoundStillAddCopy() As String
        Get
            Return ResourceManager.GetString("MsgQstnReportFileNotFoundStillAddCopy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnRewriteExistingReport() As String
        Get
            Return ResourceManager.GetString("MsgQstnRewriteExistingReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnSaveChanges() As String
        Get
            Return ResourceManager.GetString("MsgQstnSaveChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnSureDeleteFilePermanently() As String
        Get
            Return ResourceManager.GetString("MsgQstnSureDeleteFilePermanently", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnUpdateParamsTextsTables() As String
        Get
            Return ResourceManager.GetString("MsgQstnUpdateParamsTextsTables", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnWantUpdateParams() As String
        Get
            Return ResourceManager.GetString("MsgQstnWantUpdateParams", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnWantUpdateTables() As String
        Get
            Return ResourceManager.GetString("MsgQstnWantUpdateTables", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgQstnWantUpdateTexts() As String
        Get
            Return ResourceManager.GetString("MsgQstnWantUpdateTexts", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgRepFilesPathIsEmpty() As String
        Get
            Return ResourceManager.GetString("MsgRepFilesPathIsEmpty", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgRepFilesPathNotExists() As String
        Get
            Return ResourceManager.GetString("MsgRepFilesPathNotExists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgRepWithCodeNotFound() As String
        Get
            Return ResourceManager.GetString("MsgRepWithCodeNotFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTitleDeleteGroup() As String
        Get
            Return ResourceManager.GetString("MsgTitleDeleteGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTitleDeleteReport() As String
        Get
            Return ResourceManager.GetString("MsgTitleDeleteReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTitleDisplayText() As String
        Get
            Return ResourceManager.GetString("MsgTitleDisplayText", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTitleError() As String
        Get
            Return ResourceManager.GetString("MsgTitleError", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTitleInformation() As String
        Get
            Return ResourceManager.GetString("MsgTitleInformation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTitleInputIsMissing() As String
        Get
            Return ResourceManager.GetString("MsgTitleInputIsMissing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTitleMove() As String
        Get
            Return ResourceManager.GetString("MsgTitleMove", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTitleReportExists() As String
        Get
            Return ResourceManager.GetString("MsgTitleReportExists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtCannotDeleteNotEmptyGroup() As String
        Get
            Return ResourceManager.GetString("MsgTxtCannotDeleteNotEmptyGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtEnterDateForParam() As String
        Get
            Return ResourceManager.GetString("MsgTxtEnterDateForParam", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtEnterValueForParam() As String
        Get
            Return ResourceManager.GetString("MsgTxtEnterValueForParam", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtHaveToSaveChanges() As String
        Get
            Return ResourceManager.GetString("MsgTxtHaveToSaveChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtInvalidPassword() As String
        Get
            Return ResourceManager.GetString("MsgTxtInvalidPassword", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtLocationNotFound() As String
        Get
            Return ResourceManager.GetString("MsgTxtLocationNotFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtNoRecordFoundForReport() As String
        Get
            Return ResourceManager.GetString("MsgTxtNoRecordFoundForReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtSaveAsExel() As String
        Get
            Return ResourceManager.GetString("MsgTxtSaveAsExel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtSaveAsPdf() As String
        Get
            Return ResourceManager.GetString("MsgTxtSaveAsPdf", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtSaveAsTxt() As String
        Get
            Return ResourceManager.GetString("MsgTxtSaveAsTxt", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtSaveAsWord() As String
        Get
            Return ResourceManager.GetString("MsgTxtSaveAsWord", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtSelectEntryForParam() As String
        Get
            Return ResourceManager.GetString("MsgTxtSelectEntryForParam", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtSourceCodeFileSaved() As String
        Get
            Return ResourceManager.GetString("MsgTxtSourceCodeFileSaved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MsgTxtSpecifiedLocationNotFound() As String
        Get
            Return ResourceManager.GetString("MsgTxtSpecifiedLocationNotFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinBtnCancel() As String
        Get
            Return ResourceManager.GetString("PrmWinBtnCancel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinBtnChangePath() As String
        Get
            Return ResourceManager.GetString("PrmWinBtnChangePath", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinBtnExport() As String
        Get
            Return ResourceManager.GetString("PrmWinBtnExport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinBtnPrint() As String
        Get
            Return ResourceManager.GetString("PrmWinBtnPrint", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinBtnShow() As String
        Get
            Return ResourceManager.GetString("PrmWinBtnShow", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinCurrentPrinter() As String
        Get
            Return ResourceManager.GetString("PrmWinCurrentPrinter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinDebugInfoText() As String
        Get
            Return ResourceManager.GetString("PrmWinDebugInfoText", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinExportformat() As String
        Get
            Return ResourceManager.GetString("PrmWinExportformat", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinGrpHeader() As String
        Get
            Return ResourceManager.GetString("PrmWinGrpHeader", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinOptExcelData() As String
        Get
            Return ResourceManager.GetString("PrmWinOptExcelData", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinOptExcelFormatted() As String
        Get
            Return ResourceManager.GetString("PrmWinOptExcelFormatted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinOptPdf() As String
        Get
            Return ResourceManager.GetString("PrmWinOptPdf", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinOptPreview() As String
        Get
            Return ResourceManager.GetString("PrmWinOptPreview", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinOptUserDefinied() As String
        Get
            Return ResourceManager.GetString("PrmWinOptUserDefinied", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinOptWord() As String
        Get
            Return ResourceManager.GetString("PrmWinOptWord", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinRemoveQuotationMarks() As String
        Get
            Return ResourceManager.GetString("PrmWinRemoveQuotationMarks", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrmWinStorageLocation() As String
        Get
            Return ResourceManager.GetString("PrmWinStorageLocation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RepFileDateCreated() As String
        Get
            Return ResourceManager.GetString("RepFileDateCreated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RepFileDateEdited() As String
        Get
            Return ResourceManager.GetString("RepFileDateEdited", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RepFileDetails() As String
        Get
            Return ResourceManager.GetString("RepFileDetails", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RepFileIsDefault() As String
        Get
            Return ResourceManager.GetString("RepFileIsDefault", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RepFileIsReadOnly() As String
        Get
            Return ResourceManager.GetString("RepFileIsReadOnly", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RepFileLastAccess() As String
        Get
            Return ResourceManager.GetString("RepFileLastAccess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TabFavorites() As String
        Get
            Return ResourceManager.GetString("TabFavorites", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TabMain() As String
        Get
            Return ResourceManager.GetString("TabMain", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleSelectFileForImport() As String
        Get
            Return ResourceManager.GetString("TitleSelectFileForImport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TitleSelectSaveAsPath() As String
        Get
            Return ResourceManager.GetString("TitleSelectSaveAsPath", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ToolTipRepCodeInfo() As String
        Get
            Return ResourceManager.GetString("ToolTipRepCodeInfo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtNotDefinedValue() As String
        Get
            Return ResourceManager.GetString("TxtNotDefinedValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtShowReport() As String
        Get
            Return ResourceManager.GetString("TxtShowReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtStatusWaitWhileExportInProgress() As String
        Get
            Return ResourceManager.GetString("TxtStatusWaitWhileExportInProgress", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TxtStatusWaitWhileImportInProgeress() As String
        Get
            Return ResourceManager.GetString("TxtStatusWaitWhileImportInProgeress", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property WinTitleChoosePathToSaveFile() As String
        Get
            Return ResourceManager.GetString("WinTitleChoosePathToSaveFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property WinTitleRepFileProperties() As String
        Get
            Return ResourceManager.GetString("WinTitleRepFileProperties", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property WinTitleReportParameter() As String
        Get
            Return ResourceManager.GetString("WinTitleReportParameter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property WinTitleSelectLocationForExport() As String
        Get
            Return ResourceManager.GetString("WinTitleSelectLocationForExport", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property AdminWinTitle() As String
        Get
            Return ResourceManager.GetString("AdminWinTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmNewReport() As String
        Get
            Return ResourceManager.GetString("CtxmNewReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmNewReportToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmNewReportToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmNewRptWithoutFile() As String
        Get
            Return ResourceManager.GetString("CtxmNewRptWithoutFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmNewRptWithoutFileToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmNewRptWithoutFileToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmNewExternalCall() As String
        Get
            Return ResourceManager.GetString("CtxmNewExternalCall", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmNewExternalCallToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmNewExternalCallToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmNewGroup() As String
        Get
            Return ResourceManager.GetString("CtxmNewGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmNewGroupToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmNewGroupToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmDeleteGroup() As String
        Get
            Return ResourceManager.GetString("CtxmDeleteGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmDeleteGroupToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmDeleteGroupToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmRename() As String
        Get
            Return ResourceManager.GetString("CtxmRename", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmRenameFolderToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmRenameFolderToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmRenameReportToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmRenameReportToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmPaste() As String
        Get
            Return ResourceManager.GetString("CtxmPaste", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmPasteGroupToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmPasteGroupToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmGrpExport() As String
        Get
            Return ResourceManager.GetString("CtxmGrpExport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmGrpExportToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmGrpExportToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmImport() As String
        Get
            Return ResourceManager.GetString("CtxmImport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmGrpImportToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmGrpImportToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ctxmRptImportToolTip() As String
        Get
            Return ResourceManager.GetString("ctxmRptImportToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmFavoritesAdd() As String
        Get
            Return ResourceManager.GetString("CtxmFavoritesAdd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmFavoritesRemove() As String
        Get
            Return ResourceManager.GetString("CtxmFavoritesRemove", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmGrpFavoritesAddToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmGrpFavoritesAddToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmGrpFavoritesRemoveToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmGrpFavoritesRemoveToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmOpenReport() As String
        Get
            Return ResourceManager.GetString("CtxmOpenReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmOpenReportToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmOpenReportToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmParametersShow() As String
        Get
            Return ResourceManager.GetString("CtxmParametersShow", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmParametersShowToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmParametersShowToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmCopy() As String
        Get
            Return ResourceManager.GetString("CtxmCopy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmCopyToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmCopyToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmDeleteReport() As String
        Get
            Return ResourceManager.GetString("CtxmDeleteReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmDeleteReportToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmDeleteReportToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmRptExport() As String
        Get
            Return ResourceManager.GetString("CtxmRptExport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmRptExportToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmRptExportToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmProperties() As String
        Get
            Return ResourceManager.GetString("CtxmProperties", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CtxmShowPropertiesToolTip() As String
        Get
            Return ResourceManager.GetString("CtxmShowPropertiesToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AdminWinCode() As String
        Get
            Return ResourceManager.GetString("AdminWinCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AdminWinBtnOk() As String
        Get
            Return ResourceManager.GetString("AdminWinBtnOk", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AdminWinBtnCancel() As String
        Get
            Return ResourceManager.GetString("AdminWinBtnCancel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property EditVarWinBtnClose() As String
        Get
            Return ResourceManager.GetString("EditVarWinBtnClose", resourceCulture)
        End Get
    End Property
End Class
