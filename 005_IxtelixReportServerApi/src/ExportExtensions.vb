' Builds the table and file lists that a database export or import tool needs for the report
' server, and then runs that tool. Extension functions walk the report-tree hierarchy: trees,
' reports, parameters, parameter details, selections, text variables, sorts, tables and views.
' They return TableInfo entries that name each source table with its export filter, with children
' ahead of the table that owns them, plus the report file paths found in the same hierarchy.
' ExportData and ImportData take such lists, derive connection settings from the manager's
' connection string, close the shared dataset connection and run an Export or Import object.
' FixRootGrpKeyGuid brings the key of either root group back to the fixed guid that
' ReportServerManager holds for it.
Imports Ixtelix.ReportServer.Dal

Imports Ixtelix.Data
Imports Ixtelix.Data.Core
Imports Ixtelix.DBExpImp.Api
Imports System.Windows
Imports System.IO

''' <summary>
''' Members marked with the Extension attribute can be called as instance methods on the Dal types,
''' for example report.GetExportTableInfos(). All of them are Friend, so they are visible only
''' inside this assembly.
''' </summary>
Module ExportExtensions

#Region "constants"

#End Region

#Region "Functions"

#Region "GetExportTableInfos"


    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(reportServerManager As ReportServerManager) As TableInfoCollection
        If reportServerManager Is Nothing Then
            Throw New ArgumentNullException("reportServerManager")
        End If

        Dim tableinfos As New TableInfoCollection()
        ' This is the whole-database variant. Unlike the other overloads it ignores item counts
        ' and filters, and lists ten tables with a Nothing where clause so that each table is
        ' taken in full.
        tableinfos.Add(New TableInfo(reportServerManager.ParamDetSelections.SourceTableInfo.TableName, Nothing))
        tableinfos.Add(New TableInfo(reportServerManager.ParameterDetails.SourceTableInfo.TableName, Nothing))
        tableinfos.Add(New TableInfo(reportServerManager.Parameters.SourceTableInfo.TableName, Nothing))
        tableinfos.Add(New TableInfo(reportServerManager.ParameterTypes.SourceTableInfo.TableName, Nothing))
        tableinfos.Add(New TableInfo(reportServerManager.Reports.SourceTableInfo.TableName, Nothing))
        tableinfos.Add(New TableInfo(reportServerManager.ReportSorts.SourceTableInfo.TableName, Nothing))
        tableinfos.Add(New TableInfo(reportServerManager.ReportTrees.SourceTableInfo.TableName, Nothing))
        tableinfos.Add(New TableInfo(reportServerManager.Tables.SourceTableInfo.TableName, Nothing))
        tableinfos.Add(New TableInfo(reportServerManager.TextVars.SourceTableInfo.TableName, Nothing))
        tableinfos.Add(New TableInfo(reportServerManager.Views.SourceTableInfo.TableName, Nothing))
        Return tableinfos
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(parameterTypes As ParameterTypes) As TableInfoCollection
        If parameterTypes Is Nothing Then
            Throw New ArgumentNullException("parameterTypes")
        End If

        Dim tableinfos As New TableInfoCollection()
        ' Parameter types are listed without a filter, and they are listed even when the
        ' collection is empty, because this overload makes no Count check.
        tableinfos.Add(New TableInfo(parameterTypes.SourceTableInfo.TableName, Nothing))
        Return tableinfos
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(reportTree As ReportTree) As TableInfoCollection
        If reportTree Is Nothing Then
            Throw New ArgumentNullException("reportTree")
        End If

        ' Descendants come first. Nested trees and their reports are gathered before this node's
        ' own entry is appended.
        Dim tableinfos As New TableInfoCollection()
        tableinfos.AddRange(GetExportTableInfos(reportTree.ReportTrees))
        tableinfos.AddRange(GetExportTableInfos(reportTree.Reports))
        ' The node's own entry carries the clause from CreateWhereStatementForExport. It is added
        ' even when the node has no sub-trees or reports.
        tableinfos.Add(New TableInfo(reportTree.SourceColumnInfo.TableName, reportTree.CreateWhereStatementForExport()))
        Return tableinfos
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(reportTrees As ReportTrees) As TableInfoCollection
        If reportTrees Is Nothing Then
            Throw New ArgumentNullException("reportTrees")
        End If

        Dim result As New TableInfoCollection()
        ' An empty collection contributes nothing, not even its own table entry. Every collection
        ' overload here except ParameterTypes makes the same early return.
        If reportTrees.Count = 0 Then
            Return result
        End If

        ' Recursion depth follows tree depth. Example: one tree item with no sub-trees and one
        ' report whose only content is a parameter without details yields a Parameters entry, then
        ' Reports, then ReportTrees, in that order.
        For Each treeItem In reportTrees
            result.AddRange(GetExportTableInfos(treeItem.ReportTrees))
            result.AddRange(GetExportTableInfos(treeItem.Reports))
        Next

        ' Collection-level entries take their filter from SourceTableInfo.WhereStatementForExport.
        ' The single ReportTree and Report overloads build theirs through
        ' CreateWhereStatementForExport instead.
        Dim info As New TableInfo() With {.TableName = reportTrees.SourceTableInfo.TableName,
                                          .Where = reportTrees.SourceTableInfo.WhereStatementForExport}
        result.Add(info)
        Return result
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(report As Report) As TableInfoCollection
        If report Is Nothing Then
            Throw New ArgumentNullException("report")
        End If

        Dim tableinfos As New TableInfoCollection()
        tableinfos.AddRange(GetExportTableInfos(report.Parameters))
        tableinfos.AddRange(GetExportTableInfos(report.TextVars))
        tableinfos.AddRange(GetExportTableInfos(report.ReportSorts))
        tableinfos.AddRange(GetExportTableInfos(report.Tables))
        ' The report row is filtered by its own CreateWhereStatementForExport clause. This
        ' overload does not call GetExportViewInfos, so a report passed on its own adds no views
        ' entry.
        tableinfos.Add(New TableInfo(report.SourceColumnInfo.TableName, report.CreateWhereStatementForExport()))

        Return tableinfos
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(reports As Reports) As TableInfoCollection
        If reports Is Nothing Then
            Throw New ArgumentNullException("reports")
        End If

        Dim result As New TableInfoCollection()
        If reports.Count = 0 Then
            Return result
        End If

        ' Each report appends its own child entries. With several reports the same table name can
        ' therefore appear once per report, and the list is returned without merging.
        For Each reportItem In reports
            result.AddRange(GetExportTableInfos(reportItem.Parameters))
            result.AddRange(GetExportTableInfos(reportItem.TextVars))
            result.AddRange(GetExportTableInfos(reportItem.ReportSorts))
            result.AddRange(GetExportTableInfos(reportItem.Tables))
            ' Views reach the table list only through this Reports overload.
            result.AddRange(GetExportViewInfos(reportItem.Views))
        Next

        Dim info As New TableInfo() With {.TableName = reports.SourceTableInfo.TableName,
                                          .Where = reports.SourceTableInfo.WhereStatementForExport}
        result.Add(info)
        Return result
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(parameters As Parameters) As TableInfoCollection
        If parameters Is Nothing Then
            Throw New ArgumentNullException("parameters")
        End If

        Dim result As New TableInfoCollection()
        If parameters.Count = 0 Then
            Return result
        End If

        ' Each parameter's details, and through them their selections, are listed before the
        ' Parameters entry, which keeps the child-first order.
        For Each parameterItem In parameters
            result.AddRange(GetExportTableInfos(parameterItem.ParameterDetails))
        Next

        Dim info As New TableInfo() With {.TableName = parameters.SourceTableInfo.TableName,
                                          .Where = parameters.SourceTableInfo.WhereStatementForExport}
        result.Add(info)
        Return result
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(parameterDetails As ParameterDetails) As TableInfoCollection
        If parameterDetails Is Nothing Then
            Throw New ArgumentNullException("parameterDetails")
        End If

        Dim result As New TableInfoCollection()
        If parameterDetails.Count = 0 Then
            Return result
        End If

        ' Selections are the deepest level. ParamDetSelections adds at most one entry and recurses
        ' no further.
        For Each detailItem In parameterDetails
            result.AddRange(GetExportTableInfos(detailItem.ParamDetSelections))
        Next

        Dim info As New TableInfo() With {.TableName = parameterDetails.SourceTableInfo.TableName,
                                          .Where = parameterDetails.SourceTableInfo.WhereStatementForExport}
        result.Add(info)
        Return result
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(paramDetSelections As ParamDetSelections) As TableInfoCollection
        If paramDetSelections Is Nothing Then
            Throw New ArgumentNullException("paramDetSelections")
        End If

        Dim result As New TableInfoCollection()
        If paramDetSelections.Count = 0 Then
            Return result
        End If

        Dim info As New TableInfo() With {.TableName = paramDetSelections.SourceTableInfo.TableName,
                                          .Where = paramDetSelections.SourceTableInfo.WhereStatementForExport}
        result.Add(info)
        Return result
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(textVars As TextVars) As TableInfoCollection
        If textVars Is Nothing Then
            Throw New ArgumentNullException("textVars")
        End If

        Dim result As New TableInfoCollection()
        ' Text variables, sorts and tables are leaves. Each yields zero or one entry, depending
        ' only on whether the collection has items.
        If textVars.Count = 0 Then
            Return result
        End If

        Dim info As New TableInfo() With {.TableName = textVars.SourceTableInfo.TableName,
                                          .Where = textVars.SourceTableInfo.WhereStatementForExport}
        result.Add(info)
        Return result
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(reportSorts As ReportSorts) As TableInfoCollection
        If reportSorts Is Nothing Then
            Throw New ArgumentNullException("reportSorts")
        End If

        Dim result As New TableInfoCollection()
        If reportSorts.Count = 0 Then
            Return result
        End If

        Dim info As New TableInfo() With {.TableName = reportSorts.SourceTableInfo.TableName,
                                          .Where = reportSorts.SourceTableInfo.WhereStatementForExport}
        result.Add(info)
        Return result
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportTableInfos(tables As Tables) As TableInfoCollection
        If tables Is Nothing Then
            Throw New ArgumentNullException("tables")
        End If

        Dim result As New TableInfoCollection()
        If tables.Count = 0 Then
            Return result
        End If

        Dim info As New TableInfo() With {.TableName = tables.SourceTableInfo.TableName,
                                          .Where = tables.SourceTableInfo.WhereStatementForExport}
        result.Add(info)
        Return result
    End Function

    ''' <summary>
    ''' Gets a collection of export table infos .
    ''' </summary>
    ''' <returns>Table infos collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetExportViewInfos(views As Views) As TableInfoCollection
        If views Is Nothing Then
            Throw New ArgumentNullException("tables")
        End If

        Dim result As New TableInfoCollection()
        ' Views follow the same leaf pattern: one filtered entry for the views table, or an empty
        ' list when there are no views.
        If views.Count = 0 Then
            Return result
        End If

        Dim info As New TableInfo() With {.TableName = views.SourceTableInfo.TableName,
                                          .Where = views.SourceTableInfo.WhereStatementForExport}
        result.Add(info)
        Return result
    End Function

#End Region

#Region "GetRptFiles"

    ''' <summary>
    ''' Gets a collection of report file names.
    ''' </summary>
    ''' <returns>File names collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetRptFiles(report As Report) As List(Of String)
        If report Is Nothing Then
            Throw New ArgumentNullException("report")
        End If

        ' A single report always yields its path, even when NoReport is set. Only the Reports
        ' overload filters on that flag.
        Return New List(Of String)() From {report.ReportPath}
    End Function

    ''' <summary>
    ''' Gets a collection of report file names.
    ''' </summary>
    ''' <returns>File names collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetRptFiles(reportTree As ReportTree) As List(Of String)
        If reportTree Is Nothing Then
            Throw New ArgumentNullException("reportTree")
        End If

        ' Tree nodes contribute no paths of their own. Only reports under the node, at any depth,
        ' add entries.
        Dim result As New List(Of String)()
        result.AddRange(GetRptFiles(reportTree.ReportTrees))
        result.AddRange(GetRptFiles(reportTree.Reports))
        Return result
    End Function

    ''' <summary>
    ''' Gets a collection of report file names.
    ''' </summary>
    ''' <returns>File names collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetRptFiles(reportTrees As ReportTrees) As List(Of String)
        If reportTrees Is Nothing Then
            Throw New ArgumentNullException("reportTrees")
        End If

        Dim result As New List(Of String)()
        If reportTrees.Count = 0 Then
            Return result
        End If

        ' The walk is depth-first like the table walk, so the paths under nested trees come before
        ' each item's own report paths.
        For Each treeItem In reportTrees
            result.AddRange(GetRptFiles(treeItem.ReportTrees))
            result.AddRange(GetRptFiles(treeItem.Reports))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Gets a collection of report file names.
    ''' </summary>
    ''' <returns>File names collection.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function GetRptFiles(reports As Reports) As List(Of String)
        If reports Is Nothing Then
            Throw New ArgumentNullException("reports")
        End If

        Dim result As New List(Of String)()
        If reports.Count = 0 Then
            Return result
        End If

        For Each reportItem In reports
            ' Reports flagged NoReport are skipped, so the result can be shorter than
            ' reports.Count. Paths are added as given, with no existence check and no duplicate
            ' removal.
            If reportItem.NoReport = False Then
                result.Add(reportItem.ReportPath)
            End If
        Next

        Return result
    End Function


#End Region

#Region "export/import methods"

    ''' <summary>
    ''' Export data.
    ''' </summary>
    ''' <param name="filePath">File path.</param>
    ''' <param name="tableInfos">Table infos.</param>
    ''' <param name="optionCode">Option code.</param>
    ''' <param name="optionInfo">Option info.</param>
    ''' <param name="rptPath">Report path.</param>
    ''' <param name="rptFiles">Collection of rpt files.</param>
    ''' <param name="silent">Silent flag.</param>
    ''' <param name="logPath">Log file path. If empty, log file is stored in runtime path.</param>
    ''' <returns>True if succeeded, False is failed.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function ExportData(reportServerManager As ReportServerManager, filePath As String, tableInfos As TableInfoCollection, optionCode As OptionCode, optionInfo As String, rptPath As String, rptFiles As List(Of String), silent As Boolean, Optional logPath As String = Nothing) As Boolean
        ' The argument checks sit outside the Try, so they surface as they are raised, while any
        ' later failure is wrapped.
        If reportServerManager Is Nothing Then
            Throw New ArgumentNullException("reportServerManager")
        End If

        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentNullException("filePath")
        End If

        If tableInfos Is Nothing Then
            Throw New ArgumentNullException("tableInfos")
        End If

        ' An empty list is rejected before any connection work. Note that a blank or whitespace
        ' filePath above raises ArgumentNullException, not ArgumentException.
        If tableInfos.Count = 0 Then
            Throw New InvalidOperationException(RptSrvApiStrings.ErrorNoTableInfosExists)
        End If

        Try
            reportServerManager.ResetDebugFlags()
            ' Debug flags are reset and the shared dataset connection is closed before the
            ' exporter opens its own connection from the same connection string.
            ReportServerDataSet.GetInstance.CloseConnection()

            ' The helper parses the manager's connection string for its provider and exposes the
            ' server, database, DSN and credentials used below.
            Dim helper As New DbConnectionStringHelper(reportServerManager.ProviderName)
            helper.ConnectionString = reportServerManager.ConnectionString

            Dim exporter As New Export()
            If Not String.IsNullOrWhiteSpace(logPath) Then
                exporter.Log = logPath
            End If
            exporter.Silent = silent
            exporter.Flavour = FlavourType.ReportServer
            ' Without a DSN the exporter connects directly to the server and database; with a DSN
            ' it goes through ODBC. Both branches set SQL Server as the database type.
            If String.IsNullOrWhiteSpace(helper.DSN) Then
                exporter.DbType = DataBaseType.MSSqlServer
                exporter.Conn = ConnType.Manual
                exporter.Server = helper.DbServer
                exporter.DbName = helper.Database
            Else
                exporter.DbType = DataBaseType.MSSqlServer
                exporter.Conn = ConnType.ODBC
                exporter.Odbc = helper.DSN
            End If

            ' Credentials are passed through in either connection mode, taken from the parsed
            ' connection string.
            exporter.Login = helper.UserName
            exporter.Pw = helper.Password
            exporter.ImpexName = filePath
            ' The dump is written with overwrite loading and without encryption. The table list is
            ' handed over exactly as built, duplicates included.
            exporter.LoadType = LoadType.Overwrite
            exporter.Crypted = False
            exporter.TblNamesList = tableInfos

            ' The report directory and the file list are assigned only when supplied; otherwise
            ' the exporter keeps its own values.
            If rptPath IsNot Nothing Then
                exporter.RptDir = rptPath
            End If

            If rptFiles IsNot Nothing Then
                exporter.RptFileList = rptFiles
            End If

            ' The header has to be created and assigned first, because the following lines write
            ' into exporter.DumpHeader.
            exporter.DumpHeader = exporter.CreateDumpHeader()
            ' The header records the option code as its integer value, plus the product and schema
            ' versions from ReportServerManager.
            exporter.DumpHeader.OptionCode = CInt(optionCode)
            exporter.DumpHeader.AppVersion = ReportServerManager.GetProductVersion()
            exporter.DumpHeader.DbShemaVersion = ReportServerManager.GetDBShemaVersion()
            ' A blank optionInfo leaves OptionCodeInfo unset. For Group and Report codes the value
            ' is prefixed with the header's option label, so label L and info Sales give "L:
            ' Sales". Any other code stores optionInfo unchanged.
            If Not String.IsNullOrWhiteSpace(optionInfo) Then
                Dim optInfo As OptionInfo = exporter.DumpHeader.OptionInfo
                If optionCode = OptionCode.Group Then
                    exporter.DumpHeader.OptionCodeInfo = String.Format("{0}: {1}", optInfo.Label, optionInfo)
                ElseIf optionCode = OptionCode.Report Then
                    exporter.DumpHeader.OptionCodeInfo = String.Format("{0}: {1}", optInfo.Label, optionInfo)
                Else
                    exporter.DumpHeader.OptionCodeInfo = optionInfo
                End If
            End If

            ' The Boolean from Start is returned as it is, so a failure the exporter reports comes
            ' back as False rather than as an exception.
            Return exporter.Start()
        Catch ex As Exception
            ' Any failure after validation, including one from the connection helper, is rethrown
            ' as InvalidOperationException. The message is prefixed and the original exception is
            ' kept as the inner exception.
            Throw New InvalidOperationException("ExportData - Error: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Import data.
    ''' </summary>
    ''' <param name="filePath">File path.</param>
    ''' <param name="tableInfos">Table infos.</param>
    ''' <param name="rptPath">Report path.</param>
    ''' <returns>True if succeeded, False is failed.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function ImportData(reportServerManager As ReportServerManager, filePath As String, tableInfos As TableInfoCollection, rptPath As String, Optional skipShowDialog As Boolean = False) As Boolean
        If reportServerManager Is Nothing Then
            Throw New ArgumentNullException("reportServerManager")
        End If

        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentNullException("filePath")
        End If

        ' The dump file must already exist. A missing file raises ArgumentException with the
        ' formatted path before any connection is touched.
        If Not File.Exists(filePath) Then
            Throw New ArgumentException(String.Format(RptSrvApiStrings.ErrorFileNotFound, filePath), "filePath")
        End If

        Try
            ' Only the dataset connection is closed here; the debug flags are not reset as they
            ' are in ExportData.
            ReportServerDataSet.GetInstance.CloseConnection()

            Dim helper As New DbConnectionStringHelper(reportServerManager.ProviderName)
            helper.ConnectionString = reportServerManager.ConnectionString

            Dim importer As New Import()
            importer.Flavour = FlavourType.ReportServer
            ' Connection settings are derived exactly as in ExportData: a direct server and
            ' database connection without a DSN, ODBC with one.
            If String.IsNullOrWhiteSpace(helper.DSN) Then
                importer.DbType = DataBaseType.MSSqlServer
                importer.Conn = ConnType.Manual
                importer.Server = helper.DbServer
                importer.DbName = helper.Database
            Else
                importer.DbType = DataBaseType.MSSqlServer
                importer.Conn = ConnType.ODBC
                importer.Odbc = helper.DSN
            End If

            importer.Login = helper.UserName
            importer.Pw = helper.Password
            importer.ImpexName = filePath
            importer.LoadType = LoadType.Overwrite
            importer.Crypted = False
            ' The base table list is read from the table-info file inside the dump archive,
            ' located through ImpexName, so ImpexName must be assigned before this line.
            importer.TblNamesList = TableInfoExtensions.ReadTableInfoFileFromZip(importer.ImpexName)
            ' Caller entries are appended to the archive list, or used alone if the archive gave
            ' none, and only then is the merged list optimized. Without caller entries the archive
            ' list is used untouched.
            If tableInfos IsNot Nothing AndAlso tableInfos.Count > 0 Then
                If importer.TblNamesList IsNot Nothing Then
                    importer.TblNamesList.AddRange(tableInfos)
                Else
                    importer.TblNamesList = tableInfos
                End If

                importer.TblNamesList = TableInfoExtensions.OptimizeTableInfoCollection(importer.TblNamesList)
            End If
            ' RptDir is assigned even when rptPath is Nothing.
            importer.RptDir = rptPath
            importer.Message = RptSrvApiStrings.MsgTxtImport

            ' A dump that fails CheckDumpFile stops the import. A WPF warning box is shown and
            ' False is returned, and Start is never called.
            If Not importer.CheckDumpFile() Then
                MessageBox.Show(RptSrvApiStrings.MsgTxtNotCorrectlyImportFile, RptSrvApiStrings.MsgTitleImport, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If

            ' skipShowDialog is forwarded to Start. SQL views are recreated from
            ' reportServerManager.Views only after a successful import.
            Dim result As Boolean = importer.Start(skipShowDialog)
            If result Then
                '-- create sql views, if any.
                reportServerManager.Views.CreateSqlViews()
            End If

            Return result
        Catch ex As Exception
            ' Errors raised inside the Try, including any from the message box or from view
            ' creation, are wrapped in the same way as in ExportData.
            Throw New InvalidOperationException("ImportData - Error: " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "FixRootGrpKeyGuid"

    ''' <summary>
    ''' Checks and fixes the given root group existing keys.
    ''' </summary>
    ''' <returns>True if the given root group keys has been fixed, else false.</returns>
    <Runtime.CompilerServices.Extension()> _
    Friend Function FixRootGrpKeyGuid(rootGrp As ReportTree) As Boolean
        If rootGrp Is Nothing Then
            Throw New ArgumentNullException("rootGrp")
        End If

        ' Nodes that are not roots are left alone and report False.
        If Not rootGrp.IsRoot Then
            Return False
        End If

        Try
            ' Node number 1 must carry RootGrpDefaultGuid and node number 2 must carry
            ' RootGrpUserGuid. Any other node number, or a key that already matches, returns False
            ' without changes.
            If rootGrp.NodeNbr = 1 Then
                '-- check if key is default guid.
                If rootGrp.Key <> ReportServerManager.RootGrpDefaultGuid Then
                    '-- replace It and its child nodes parent node key with default guid.
                    FixKeyGuid(rootGrp, ReportServerManager.RootGrpDefaultGuid)
                    ' True means a rewrite was attempted. Because FixKeyGuid catches its own
                    ' exceptions, True is returned even when the save did not go through.
                    Return True
                End If
            ElseIf rootGrp.NodeNbr = 2 Then
                '-- check if key is user guid.
                If rootGrp.Key <> ReportServerManager.RootGrpUserGuid Then
                    '-- replace It and its child nodes parent node key with user guid.
                    FixKeyGuid(rootGrp, ReportServerManager.RootGrpUserGuid)
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            ' Exceptions from the checks themselves are wrapped with the function name attached.
            Throw New InvalidOperationException("Error - FixRootGrpKeyGuid", ex)
        End Try
    End Function

    ''' <summary>
    ''' Fixes the given root group key by replacing it with a valid guid value.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Private Sub FixKeyGuid(rootGrp As ReportTree, validGuid As Guid)
        ' Only FixRootGrpKeyGuid calls this, after it has chosen the guid that matches the root's
        ' node number.
        If rootGrp Is Nothing Then
            Throw New ArgumentNullException("rootGrp")
        End If

        Try
            ' Only direct children are pointed at the new key. Deeper descendants keep their
            ' ParentNodeKey, which refers to those children and not to the root.
            If rootGrp.ReportTrees.Count > 0 Then
                For Each node In rootGrp.ReportTrees
                    '-- replace parent node key with the valid guid.
                    node.ParentNodeKey = validGuid
                Next
            End If
            '-- replace the key with the valid guid value.
            rootGrp.Key = validGuid
            ' Children are updated before the root key changes, and the save comes last.
            ' Save(False) is called on the root node only.
            rootGrp.Save(False)
        Catch ex As Exception
            'problems with row modifications ! Do nothing.
        End Try
    End Sub

#End Region

#End Region

End Module
