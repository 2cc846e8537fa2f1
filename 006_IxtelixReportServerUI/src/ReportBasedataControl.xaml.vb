' Code-behind for a WPF editor control that edits a Report taken from its DataContext. The user
' can pick a report or document file, refresh its data, open the file, choose export folders and
' programs, and mark the report as having no file. The file-selection path runs from ImportReport
' through DefineFolderForReport and CopyRptToRightFolder, which move files from elsewhere into
' folders under the manager's report root. The choice then reaches Report.ImportReport for .rpt
' files, or only Report.ReportFileName for other files. The last folders chosen in the dialogs are
' kept in ControlSettings.Default, so the next dialog starts there.
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports System.Windows
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.ReportServer.Utility
Imports Ixtelix.Core
Imports Ixtelix.Data
Imports Ixtelix.Windows.Tools

Partial Friend Class ReportBasedataControl

    Public Sub New()

        ' The theme is applied before InitializeComponent, so it is already set when the XAML
        ' elements are created.
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

        ' This call is required by the designer.
        InitializeComponent()

        'Lade Information Windows
        GetWinListItems()
    End Sub

    Private ReadOnly Property Report() As Report
        Get
            ' Returns Nothing when the DataContext is unset or is not a Report. Most handlers
            ' check for this before using it.
            Return TryCast(Me.DataContext, Report)
        End Get
    End Property

    Private Sub cmdReportPath_Click(sender As Object, e As RoutedEventArgs) Handles cmdReportPath.Click
        'Importiert die Daten aus dem Report inkl. Feldnamen und Parameter
        ImportReport()
    End Sub

    Private Sub CmdUpdateParams_Click(sender As Object, e As RoutedEventArgs) Handles cmdUpdateParams.Click
        ' Runs only after the user confirms. The Finally block turns the window back on and
        ' removes the wait cursor even if the import throws.
        If MessageBox.Show(RptSrvUIStrings.MsgQstnUpdateParamsTextsTables, UIHelper.GetWindowTitle(Me), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Try
                UIHelper.SetWaitCursor()
                UIHelper.GetWindow(Me).IsEnabled = False
                Thread.Sleep(25)
                ' Calls the parameterless ImportReport on the bound report. The file-dialog path
                ' instead passes the new file path.
                Report.ImportReport()

            Finally
                UIHelper.GetWindow(Me).IsEnabled = True
                UIHelper.RemoveWaitCursor()
            End Try
        End If
    End Sub

    Private Sub cmdOpenCrystal_Click(sender As Object, e As RoutedEventArgs) Handles cmdOpenCrystal.Click
        ' Returns silently if there is no report, if it is not a report file, or if no application
        ' path is configured. Later failures show a message instead.
        If Report Is Nothing OrElse Not Report.IsReportFile OrElse String.IsNullOrWhiteSpace(Report.Manager.OpenRptAppPath) Then
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(Report.ReportPath) Then
            MessageBox.Show("Es gibt keine Reportdatei zum öffnen.", "Verbindung aktualsieren?", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If Not File.Exists(Report.ReportPath) Then
            MessageBox.Show($"Die Reportdatei ""{Report.ReportPath}"" wurde nicht gefunden.", "Verbindung aktualsieren?", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' The default button is No. Whatever the answer, the file is still opened below.
        If MessageBox.Show("Wollen Sie die Daten-Verbindung in diesem Report aktualisieren?", "Verbindung aktualsieren?", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
            'Update Connection to current Manager Setting
            CrReportHelper.UpdateConnection(Report.ReportPath, Report.Manager.RepDataProviderName, Report.Manager.RepDataConnectionString)
        End If

        ' Opens the file through the shell, so it starts in whatever program is registered for its
        ' extension.
        Process.Start(Report.ReportPath)
    End Sub

    Private Sub ReportBasedataControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If System.ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
            Exit Sub
        End If

        ' For a new report that is not marked NoReport, the file dialog opens as soon as the
        ' control loads. Cancelling it closes the window (see ImportReport).
        UIServices.SetBusyState()

        'Import Report File
        If Report IsNot Nothing AndAlso Report.IsNew AndAlso Not Report.NoReport Then
            ImportReport()
        End If
    End Sub

    Private Sub ReportBasedataControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Nothing happens when the same object is assigned again.
        If Object.Equals(e.OldValue, e.NewValue) Then
            Exit Sub
        End If

        ' Sets the same eleven export controls as the chkExportAllowed handlers, based on the new
        ' report's ExportAllowed. A missing or non-Report context disables all of them.
        If Report IsNot Nothing AndAlso Report.ExportAllowed Then
            cboExportFormat.IsEnabled = True
            txtExportPath.IsEnabled = True
            chkUnquote.IsEnabled = True
            cmdSelectPath.IsEnabled = True
            txbFileName.IsEnabled = True
            chkAddDatePrefix.IsEnabled = True
            txbPrefixDateFormat.IsEnabled = True
            txbOpenWith.IsEnabled = True
            cboCodePage.IsEnabled = True
            chkAutoOpen.IsEnabled = True
            cmdSelectProgramPath.IsEnabled = True
        Else
            cboExportFormat.IsEnabled = False
            txtExportPath.IsEnabled = False
            chkUnquote.IsEnabled = False
            cmdSelectPath.IsEnabled = False
            txbFileName.IsEnabled = False
            chkAddDatePrefix.IsEnabled = False
            txbPrefixDateFormat.IsEnabled = False
            txbOpenWith.IsEnabled = False
            cboCodePage.IsEnabled = False
            chkAutoOpen.IsEnabled = False
            cmdSelectProgramPath.IsEnabled = False
        End If
    End Sub

    Private Sub ImportReport()

        ' The filter lists report, PDF, Word and Excel files plus a catch-all. Only the .rpt
        ' extension leads to a full import below.
        Dim fileDialog = New OpenFileDialog() With {
        .Title = "Report auswählen",
        .RestoreDirectory = False,
        .Filter = "Crystal Reports (*.rpt)|*.rpt|" &
                  "PDF Documents (*.pdf)|*.pdf|" &
                  "Word Documents (*.doc, *.docx)|*.doc;*.docx|" &
                  "Excel Worksheets (*.xls, *.xlsx)|*.xls;*.xlsx|" &
                  "All Files (*.*)|*.*"
    }

        ' Read before the dialog opens. It is used only when the dialog is cancelled, to drop a
        ' report that was never given a file.
        Dim isNew As Boolean = Report.IsNew

        ' The dialog starts in the folder of the last file chosen, if that folder still exists.
        ' Otherwise it starts in the user's Documents folder.
        If Not String.IsNullOrWhiteSpace(ControlSettings.Default.LastSelectedReportPath) AndAlso Directory.Exists(Path.GetDirectoryName(ControlSettings.Default.LastSelectedReportPath)) Then
            fileDialog.InitialDirectory = Path.GetDirectoryName(ControlSettings.Default.LastSelectedReportPath)
        Else
            fileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If

        If fileDialog.ShowDialog() Then
            Try
                UIHelper.SetWaitCursor()
                UIHelper.GetWindow(Me).IsEnabled = False
                Thread.Sleep(25)

                ' The chosen file is saved as the last selection before any copying, so it is
                ' remembered even if the copy or import then fails.
                ControlSettings.Default.LastSelectedReportPath = fileDialog.FileName
                ControlSettings.Default.Save()

                Dim fileName As String = Path.GetFileName(fileDialog.FileName)
                Dim userSelectedFolderPath As String = Path.GetDirectoryName(fileDialog.FileName)

                ' May copy the file into the report folders and return the copy's path. The rest
                ' of the block works with that path, not the original.
                Dim newFilePath As String = DefineFolderForReport(fileName, userSelectedFolderPath)

                ' This comparison is ordinal and ignores case, so a file ending in ".RPT" is
                ' imported as a report.
                If String.Equals(Path.GetExtension(newFilePath), ".rpt", StringComparison.OrdinalIgnoreCase) Then
                    Report.ImportReport(newFilePath)
                Else
                    ' For documents only the bare file name is stored. The folder is decided by
                    ' DefineFolderForReport and is not kept in the report here.
                    Report.ReportFileName = Path.GetFileName(newFilePath)
                End If

            Finally
                UIHelper.GetWindow(Me).IsEnabled = True
                UIHelper.RemoveWaitCursor()
            End Try
        ElseIf isNew Then
            ' Cancelling the dialog for a new report cancels the report and closes the hosting
            ' window.
            Report.Cancel()
            UIHelper.GetWindow(Me).Close()
        End If
    End Sub

    Private Function DefineFolderForReport(fileName As String, selectedFolderPath As String) As String
        Dim selectedFileFullPath As String = Path.Combine(selectedFolderPath, fileName)
        Dim reportRootPath As String = Report.Manager.ReportPath
        Dim userFolderPath As String = Path.Combine(reportRootPath, "User")
        Dim docsFolderPath As String = Path.Combine(reportRootPath, "Docs")
        Dim userdocsFolderPath As String = Path.Combine(reportRootPath, "DocsUser")

        ' Files picked directly from the root, User or Docs folder keep their path. The comparison
        ' is ordinal and case-sensitive, on the strings as returned by the dialog.
        If Not selectedFolderPath.Equals(reportRootPath) AndAlso Not selectedFolderPath.Equals(userFolderPath) AndAlso Not selectedFolderPath.Equals(docsFolderPath) Then
            ' Example: with root R, picking a.rpt from another folder for a non-system report
            ' gives R\User\a.rpt. A system report goes to R itself. A .pdf goes to R\Docs for
            ' system reports and to R\DocsUser for the others.
            Select Case Path.GetExtension(fileName).ToLowerInvariant()
                Case ".rpt"
                    Return If(Report.SystemReport, CopyRptToRightFolder(selectedFileFullPath, reportRootPath), CopyRptToRightFolder(selectedFileFullPath, userFolderPath))
                Case Else
                    Return If(Report.SystemReport, CopyRptToRightFolder(selectedFileFullPath, docsFolderPath), CopyRptToRightFolder(selectedFileFullPath, userdocsFolderPath))
            End Select
        Else
            Return selectedFileFullPath
        End If
    End Function

    Private Function CopyRptToRightFolder(fileFullPath As String, folderPath As String) As String
        'Create missing folder
        If Not Directory.Exists(folderPath) Then
            ' Creates the target folder, so copying into a User or Docs subfolder works the first
            ' time.
            Directory.CreateDirectory(folderPath)
        End If

        Dim folderFilePath As String = Path.Combine(folderPath, Path.GetFileName(fileFullPath))
        ' If source and target are the same file, the target path is returned without copying,
        ' since File.Copy cannot copy a file onto itself. The comparison uses full paths and
        ' ignores case.
        If String.Equals(Path.GetFullPath(fileFullPath), Path.GetFullPath(folderFilePath), StringComparison.OrdinalIgnoreCase) Then Return folderFilePath

        'Copy selected file only if not existing or if user answer positive
        If Not File.Exists(folderFilePath) Then
            File.Copy(fileFullPath, folderFilePath)
        Else
            ' The dialog offers only Yes and No. No keeps the existing file and still returns its
            ' path, so the old copy is what gets used.
            Select Case MessageBox.Show(String.Format(RptSrvUIStrings.MsgQstnRewriteExistingReport, folderPath), RptSrvUIStrings.MsgTitleInformation, MessageBoxButton.YesNo, MessageBoxImage.Information)
                Case MessageBoxResult.No
                    Return folderFilePath
                Case MessageBoxResult.Yes
                    File.Copy(fileFullPath, folderFilePath, True)
            End Select
        End If

        Return folderFilePath
    End Function

    Private Sub cboExportFormat_Loaded(sender As Object, e As RoutedEventArgs) Handles cboExportFormat.Loaded
        ' The export format and code page lists are assigned when each combo loads.
        cboExportFormat.ItemsSource = HardCodedLists.CrExportFormats
    End Sub

    Private Sub cboCodePage_Loaded(sender As Object, e As RoutedEventArgs) Handles cboCodePage.Loaded
        cboCodePage.ItemsSource = HardCodedLists.CrCodePages
    End Sub

    ''' <summary>
    ''' Checking the box enables the eleven export controls. Unchecking it disables them again.
    ''' </summary>
    Private Sub chkExportAllowed_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkExportAllowed.Checked
        cboExportFormat.IsEnabled = True
        txtExportPath.IsEnabled = True
        chkUnquote.IsEnabled = True
        cmdSelectPath.IsEnabled = True
        txbFileName.IsEnabled = True
        chkAddDatePrefix.IsEnabled = True
        txbPrefixDateFormat.IsEnabled = True
        txbOpenWith.IsEnabled = True
        cboCodePage.IsEnabled = True
        chkAutoOpen.IsEnabled = True
        cmdSelectProgramPath.IsEnabled = True
    End Sub

    Private Sub chkExportAllowed_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkExportAllowed.Unchecked
        cboExportFormat.IsEnabled = False
        txtExportPath.IsEnabled = False
        chkUnquote.IsEnabled = False
        cmdSelectPath.IsEnabled = False
        txbFileName.IsEnabled = False
        chkAddDatePrefix.IsEnabled = False
        txbPrefixDateFormat.IsEnabled = False
        txbOpenWith.IsEnabled = False
        cboCodePage.IsEnabled = False
        chkAutoOpen.IsEnabled = False
        cmdSelectProgramPath.IsEnabled = False
    End Sub

    Private Sub cmdSelectPath_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdSelectPath.Click
        ' Folder picker. It starts at the report's current export path, then at the last export
        ' folder used, then at Documents.
        If Report Is Nothing Then Exit Sub

        Using dlg As New CommonOpenFileDialog
            dlg.Title = RptSrvUIStrings.WinTitleSelectLocationForExport
            dlg.EnsureFileExists = False
            dlg.EnsurePathExists = True
            dlg.IsFolderPicker = True
            If Not String.IsNullOrWhiteSpace(Report.ExportSettings.ExportPath) AndAlso Directory.Exists(Report.ExportSettings.ExportPath) Then
                dlg.InitialDirectory = Report.ExportSettings.ExportPath
            ElseIf Not String.IsNullOrWhiteSpace(ControlSettings.Default.LastSelectedExportPath) AndAlso Directory.Exists(ControlSettings.Default.LastSelectedExportPath) Then
                dlg.InitialDirectory = ControlSettings.Default.LastSelectedExportPath
            Else
                dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End If

            If dlg.ShowDialog(UIHelper.GetWindow(Me)) = CommonFileDialogResult.Ok Then
                ' The chosen folder is stored both as the user-wide default and on the report.
                ControlSettings.Default.LastSelectedExportPath = dlg.FileName
                ControlSettings.Default.Save()
                Report.ExportSettings.ExportPath = dlg.FileName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' File picker, since IsFolderPicker is not set. The report stores a full file path, so it is
    ''' tested with File.Exists. The setting stores a folder, so it is tested with Directory.Exists.
    ''' </summary>
    Private Sub cmdSelectProgramPath_Click(sender As Object, e As RoutedEventArgs)
        If Report Is Nothing Then Exit Sub

        Using dlg As New CommonOpenFileDialog
            dlg.Title = RptSrvUIStrings.WinTitleSelectLocationForExport
            dlg.EnsureFileExists = True
            dlg.EnsurePathExists = True
            If Not String.IsNullOrWhiteSpace(Report.ExportSettings.ExportOpenWith) AndAlso File.Exists(Report.ExportSettings.ExportOpenWith) Then
                dlg.InitialDirectory = Path.GetDirectoryName(Report.ExportSettings.ExportOpenWith)
            ElseIf Not String.IsNullOrWhiteSpace(ControlSettings.Default.LastExportOpenWith) AndAlso Directory.Exists(ControlSettings.Default.LastExportOpenWith) Then
                dlg.InitialDirectory = ControlSettings.Default.LastExportOpenWith
            Else
                dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End If

            If dlg.ShowDialog(UIHelper.GetWindow(Me)) = CommonFileDialogResult.Ok Then
                ' Only the program's folder is remembered in the settings. The report gets the
                ' full path of the program file.
                ControlSettings.Default.LastExportOpenWith = Path.GetDirectoryName(dlg.FileName)
                ControlSettings.Default.Save()
                Report.ExportSettings.ExportOpenWith = dlg.FileName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Called from the constructor. Like the Loaded handler, it does nothing in the designer.
    ''' </summary>
    Private Sub GetWinListItems()
        If System.ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
            Exit Sub
        End If

        UIServices.SetBusyState()

        ' Fills the window combo from RptHelpers.WindowsList together with the not-defined caption
        ' text.
        Dim MyFields As New CboItems(RptHelpers.WindowsList.ToList, Nothing, RptSrvUIStrings.TxtNotDefinedValue)
        cboWindowsInfo.ItemsSource = MyFields
    End Sub

    Private Sub chkNoReport_Click(sender As Object, e As RoutedEventArgs) Handles chkNoReport.Click
        ' Acts only when the report is now marked NoReport and still has a file name. Yes clears
        ' the file name and No sets NoReport back to False. This handler changes no file on disk.
        If Report.NoReport AndAlso Not String.IsNullOrWhiteSpace(Report.ReportFileName) Then
            'Report setzen = Reportdatei löschen
            Select Case MessageBox.Show("Report file will be deleted. Continue?", UIHelper.GetWindowTitle(Me), MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                Case MessageBoxResult.Yes
                    Report.ReportFileName = String.Empty
                Case MessageBoxResult.No
                    Report.NoReport = False
            End Select
        End If
    End Sub
End Class
