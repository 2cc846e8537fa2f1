' Drives the save dialogs for exporting report-server data to zip files, and hands each confirmed
' export to the ReportServerManager given at construction. Each public export method follows the
' same sequence. It builds a date-prefixed default file name and starts the dialog in the
' remembered export folder, or in My Documents. If the user confirms, it sets the busy cursor,
' stores the chosen folder in LastPathOfExport and calls ExportData with the table infos and
' option code for that kind of export. Any exception from that sequence is shown in a message box
' and not rethrown.
Imports System.IO
Imports System.Windows
Imports Ixtelix.Core
Imports Ixtelix.DBExpImp.Api
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Tools

''' <summary>
''' Exportiert die Daten zur Programmpflege
''' </summary>
Public Class ExportData

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="repServerManager">Report Server Manager</param>
    Public Sub New(repServerManager As ReportServerManager)
        ' The manager is required because every export method reads its report path, its table
        ' infos or its ParameterTypes.
        If repServerManager Is Nothing Then Throw New ArgumentNullException("repServerManager")
        _RootServerManager = repServerManager
    End Sub

    ''' <summary>
    ''' Root Server Manager
    ''' </summary>
    Private ReadOnly _RootServerManager As ReportServerManager
    Public ReadOnly Property RootServerManager As ReportServerManager
        Get
            Return _RootServerManager
        End Get
    End Property

    ''' <summary>
    ''' Letzter LokaleReportPath für Export
    ''' </summary>
    Public Property LastPathOfExport() As String
        Get
            ' The value is read from the application settings each time, so it survives restarts.
            Return ControlSettings.Default.LastExportPath
        End Get
        Set
            ' Object.Equals also handles Nothing on either side, and an unchanged value skips the
            ' settings write to disk.
            If (Object.Equals(LastPathOfExport, Value)) Then Return
            ControlSettings.Default.LastExportPath = Value
            ControlSettings.Default.Save()
        End Set
    End Property

    ''' <summary>
    ''' Alle Reports exportieren.
    ''' </summary>
    Public Sub ExportAll()
        ' The default name is the current date as eight digits (year, month, day) followed by
        ' "_AlleReports.zip".
        Dim dlg As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog With
    {
        .FileName = $"{Date.Now.ToString("yyyyMMdd")}_AlleReports.zip",
        .Title = RptSrvUIStrings.TitleSelectSaveAsPath,
        .Filter = "Zip File|*.zip"
    }
        ' An empty remembered folder, or one deleted since the last export, falls back to My
        ' Documents so the dialog never opens on a missing path.
        If (String.IsNullOrWhiteSpace(LastPathOfExport) OrElse Not Directory.Exists(LastPathOfExport)) Then
            dlg.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        Else
            dlg.InitialDirectory = LastPathOfExport
        End If

        Try
            ' ShowDialog returns a nullable Boolean, and VB treats Nothing as False here, so
            ' cancelling or closing the dialog exports nothing.
            If (dlg.ShowDialog()) Then
                UIServices.SetBusyState()
                ' The folder is saved before ExportData runs, so it is remembered even if the
                ' export then throws.
                LastPathOfExport = Path.GetDirectoryName(dlg.FileName)
                ' A full export uses the manager's own table infos with OptionCode.All, with no
                ' display name and no rpt file list.
                RootServerManager.ExportData(dlg.FileName, RootServerManager.GetExportTableInfos(), OptionCode.All, Nothing, RootServerManager.ReportPath, Nothing, False, Nothing)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Gibt Reports aus einer <see cref="ReportTree"/> aus.
    ''' </summary>
    ''' <param name="reportTree">Report Tree </param>
    Public Sub Export(ByVal reportTree As ReportTree)
        If reportTree Is Nothing Then Throw New ArgumentNullException("reportTree")

        Dim opt As OptionCode
        ' Root nodes map by tree type: the default tree gives DefaultReports and the user tree
        ' gives UserReports. Any non-root node is exported as a Group.
        If reportTree.IsRoot Then
            If reportTree.TreeType = ReportTreeType.DefaultTree Then
                opt = OptionCode.DefaultReports
            ElseIf reportTree.TreeType = ReportTreeType.UserTree Then
                opt = OptionCode.UserReports
            End If
        Else
            opt = OptionCode.Group
        End If
        Dim tabInfo As New TableInfoCollection
        Dim name As String
        Dim fileName As String = ""

        If (opt = OptionCode.DefaultReports) Then
            ' Default-report exports start with the parameter-type (variable) tables, and the
            ' tree's own tables are appended after the dialog is confirmed.
            tabInfo.AddRange(RootServerManager.ParameterTypes.GetExportTableInfos())
            ' The file-name prefix depends on the host application, so a Kore installation
            ' suggests "stdrepkore_" plus the date plus ".zip". Unlisted applications fall back to
            ' "DefaultReports".
            Select Case RootServerManager.ImplementedInApp
                Case AppType.Kore
                    name = "stdrepkore"
                Case AppType.Vastum
                    name = "stdrepvastum"
                Case AppType.Anbu
                    name = "stdrepanbu"
                Case Else
                    name = "DefaultReports"
            End Select
            ' Only this branch puts the name before the date, while the user and group branches
            ' put the date first.
            fileName = $"{name}_{Date.Now.ToString("yyyyMMdd")}.zip"
        ElseIf opt = OptionCode.UserReports Then
            name = "UserReports"
            fileName = $"{Date.Now.ToString("yyyyMMdd")}_{name}.zip"

        Else
            ' Group exports are named after the node's display name, made usable as a file name.
            name = reportTree.DisplayName
            name = name.ValidateFilename()
            fileName = $"{Date.Now.ToString("yyyyMMdd")}_{name}.zip"
        End If


        Dim dlg As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog With
        {
            .FileName = fileName,
            .Title = RptSrvUIStrings.TitleSelectSaveAsPath,
            .Filter = "Zip File|*.zip"
        }
        If (String.IsNullOrWhiteSpace(LastPathOfExport) OrElse Not Directory.Exists(LastPathOfExport)) Then
            dlg.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        Else
            dlg.InitialDirectory = LastPathOfExport
        End If

        Try
                If (dlg.ShowDialog()) Then
                    UIServices.SetBusyState()
                    LastPathOfExport = Path.GetDirectoryName(dlg.FileName)
                ' The tree's tables are collected only after the user confirms, so a cancelled
                ' dialog does no tree traversal.
                tabInfo.AddRange(reportTree.GetExportTableInfos())
                ' The tree's display name and its rpt files travel with the data, so the archive
                ' holds both table rows and report files.
                RootServerManager.ExportData(dlg.FileName, tabInfo, opt, reportTree.DisplayName, RootServerManager.ReportPath, reportTree.GetRptFiles(), False, Nothing)
            End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try
    End Sub

    ''' <summary>
    ''' Gibt einen Report aus
    ''' </summary>
    ''' <param name="report">Report</param>
    ''' <param name="baseFileName">Default: report.DisplayName</param>
    ''' <exception cref="ArgumentNullException"></exception>
    Public Sub Export(report As Report, Optional baseFileName As String = Nothing)
        If report Is Nothing Then Throw New ArgumentNullException("reportTree")

        ' A Nothing or whitespace-only name falls back to the report's display name before it is
        ' made usable as a file name.
        If (String.IsNullOrWhiteSpace(baseFileName)) Then baseFileName = report.DisplayName
        baseFileName = baseFileName.ValidateFilename()
        Dim dlg As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog With
        {
            .FileName = $"{Date.Now.ToString("yyyyMMdd")}_{baseFileName}.zip",
            .Title = RptSrvUIStrings.TitleSelectSaveAsPath,
            .Filter = "Zip File|*.zip"
        }
        If (String.IsNullOrWhiteSpace(LastPathOfExport) OrElse Not Directory.Exists(LastPathOfExport)) Then
            dlg.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        Else
            dlg.InitialDirectory = LastPathOfExport
        End If

        Try
            If (dlg.ShowDialog()) Then
                UIServices.SetBusyState()
                LastPathOfExport = Path.GetDirectoryName(dlg.FileName)
                ' A single-report export combines the report's tables and rpt files under
                ' OptionCode.Report.
                RootServerManager.ExportData(dlg.FileName, report.GetExportTableInfos(), OptionCode.Report, report.DisplayName, RootServerManager.ReportPath, report.GetRptFiles(), False, Nothing)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Exportiert alle Variablen.
    ''' </summary>
    ''' <param name="baseFileName">Dateiname. Default: ReportServerVariablen</param>
    Public Sub ExportVariables(Optional baseFileName As String = Nothing)
        ' Without a usable name, the suggested file becomes the date, then
        ' "_ReportServerVariablen.zip".
        If (String.IsNullOrWhiteSpace(baseFileName)) Then baseFileName = "ReportServerVariablen"
        baseFileName = baseFileName.ValidateFilename()
        Dim dlg As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog With
    {
        .FileName = $"{Date.Now.ToString("yyyyMMdd")}_{baseFileName}.zip",
        .Title = RptSrvUIStrings.TitleSelectSaveAsPath,
        .Filter = "Zip File|*.zip"
    }

        If (String.IsNullOrWhiteSpace(LastPathOfExport) OrElse Not Directory.Exists(LastPathOfExport)) Then
            dlg.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        Else
            dlg.InitialDirectory = LastPathOfExport
        End If

        Try
            If (dlg.ShowDialog()) Then
                UIServices.SetBusyState()
                LastPathOfExport = Path.GetDirectoryName(dlg.FileName)
                ' Unlike the other exports, this one passes no report path and no rpt files, only
                ' the parameter-type tables under OptionCode.Variables.
                RootServerManager.ExportData(dlg.FileName, RootServerManager.ParameterTypes.GetExportTableInfos(), OptionCode.Variables, Nothing, Nothing, Nothing, False, Nothing)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

End Class
