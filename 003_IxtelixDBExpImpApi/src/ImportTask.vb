' Imports a database dump into a target database on a background task, using one transaction that
' is committed only if every phase succeeds. StartImport checks the settings, opens a DatabaseInfo
' with a transaction and extracts an archive into TempDir when needed. For Overwrite it then
' clears the existing rows, loads each table's keys through LoadTableKeysToDictionary and writes
' rows through LoadDataToTables. SQL Server uses SqlBulkCopy; other providers run one
' parameterised statement per row, chosen by LoadType. The dumpFile and dbInfo fields are shared
' with the module helpers, which roll back and release them on cancellation or report SQL errors.
' Set all properties before calling StartImp.
Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports System.Threading.Tasks
Imports Ixtelix.Core.Logging
Imports Ixtelix.Coding
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.Common
Imports Ixtelix.Core

''' <summary>
''' Runs one import per StartImp call and reports progress through the counters and format strings
''' inherited from BaseTask.
''' </summary>
Public Class ImportTask
    Inherits BaseTask

    ''' <summary>
    ''' Public so that FinalizeCancelImport can dispose it; it is set in StartImport and reset to
    ''' Nothing in its Finally block.
    ''' </summary>
    Public dumpFile As DumpFile
    ''' <summary>
    ''' Holds the connection and transaction for the current run; SQLImportExceptionMessage reads
    ''' DBName from it while a run is active.
    ''' </summary>
    Public dbInfo As DatabaseInfo
    ''' <summary>
    ''' Recomputed per table by GetBatchSize; it only carries the value for the table currently
    ''' being processed.
    ''' </summary>
    Private batchsize As Integer

    Sub New(progress As IProgress(Of ExpImpProgressInfo), log As SimpleLogger, Optional ByVal ct As CancellationToken = Nothing)

        MyBase.New(progress, log, ct)
        ' Kept so that Cancelrequested and StartImp observe the same token; the default token can
        ' never be cancelled, so without one the import always runs to the end.
        ImportCancellationToken = ct
        ' Both format strings are replaced per phase in StartImport, LoadTableKeysToDictionary and
        ' LoadDataToTables.
        ProgressTextFormat = "Tabelle {0} von {1} Tabellen wird importiert"
        SubProgressTextFormat = "Zeile {0} von {1} Zeilen wird importiert"

    End Sub

#Region "Eigenschaften"

    Public Property Provider As ProviderName

    Public Property ConnectionString As String

    Public Property DumpFilePath As String

    Public Property Flavour As FlavourType

    Public Property LoadType As LoadType

    Public Property TempDir As String

    Public Property CompanyNbr As Integer

    Public Property silent As Boolean

    ''' <summary>
    ''' Polled only between tables and phases, so a cancel request never interrupts a table that is
    ''' already being read or written.
    ''' </summary>
    Public ReadOnly Property Cancelrequested As Boolean
        Get
            Return ImportCancellationToken.IsCancellationRequested
        End Get
    End Property

    Private Property ImportCancellationToken As CancellationToken

#End Region

#Region "Privater Import"

    'Haupt-Import
    Private Function StartImport() As Boolean
        ' Stays False on validation failure, exception or cancellation; it becomes True only after
        ' the commit.
        Dim tempValue As Boolean = False
        ' Cleared first so that the Catch and Finally blocks only touch a connection opened by
        ' this run.
        dbInfo = Nothing
        Try

            ' The checks throw inside the Try, so a missing setting is logged and shown, and
            ' StartImp returns False instead of faulting.
            If Me.Provider = ProviderName.None Then
                Throw New InvalidOperationException("Es wurde kein Provider angegeben")
            End If

            'Connector-String auf "Nothing" oder "" überprüfen
            If String.IsNullOrWhiteSpace(Me.ConnectionString) Then Throw New InvalidOperationException("Es wurde kein Connection String angegeben.")

            'Dump-Datei auf "Nothing" oder "" überprüfen
            If String.IsNullOrWhiteSpace(Me.DumpFilePath) Then Throw New InvalidOperationException("Es wurde kein DumpFilePath übergeben.")

            'Dump-Datei auf Existenz überprüfen
            If Not File.Exists(Me.DumpFilePath) Then Throw New FileNotFoundException(String.Format("Die Datei ""{0}"" konnte nicht gefunden werden.", Me.DumpFilePath))

            'Log - Progress - Current Import ...
            Log.Info("Import gestartet am " & DateTime.Now.ToString("G"))

            ' The main bar stays indeterminate until the table count is known; the row bar is
            ' determinate.
            IsIndeterminate = True
            SubIsIndeterminate = False

            'Progress - Data initialisieren
            Report(Nothing, -1, Nothing, -1, -1, Nothing, Nothing, -1, Nothing, -1, -1, Nothing)

            'DatabaseInfo - Verbindung aufbau und Abfragen der  Datenbank ausführen
            dbInfo = New DatabaseInfo(Me.Provider, Me.ConnectionString, True, False)

            'Dateistruktur prüfen. Wird extrahiert falls es sich um eine komprimierte Datei handelt
            If DumpFile.IsArchiveFile(Me.DumpFilePath) Then
                Log.Info("Datei wird extrahiert...")
                ' ExtractToDirectory throws if a file it would write already exists, so TempDir
                ' must not already hold files from an earlier extraction.
                ZipFile.ExtractToDirectory(Me.DumpFilePath, Me.TempDir)
                Log.Info("Datei erfolgreich extrahiert.")

                'Progress - Data initialisieren and Progress für Extrahieren
                Log.Info("Import wird vorbereitet...")

                ' Expects the archive to place a file named data_dmp.txt directly in TempDir.
                dumpFile = New DumpFile(Path.Combine(Me.TempDir, "data_dmp.txt"), Me.CompanyNbr, False)
            Else
                dumpFile = New DumpFile(Me.DumpFilePath, Me.CompanyNbr, False)
            End If

            'DataDumpFile - Lesen der Daten vorbereiten.
            Dim dataFile As DataDumpFile = dumpFile.DataDumpFile
            ' Starts before any delete, so the deletes, key loading and row writes are committed
            ' or rolled back together.
            dbInfo.BeginTransaction()

            dataFile.UpdateTargetInfos(dbInfo)

            ' Every phase resets CurrentCount to 0 and advances it by one per table, so the main
            ' bar counts against this total.
            MaxCount = dataFile.Tables.Count ' Tables to importiere

            If Me.LoadType = Ixtelix.DBExpImp.Api.LoadType.Overwrite Then

                ProgressTextFormat = "Daten aus Tabelle {0} von {1} werden gelöscht..."

                ' For ReportServer the rows are deleted before the foreign keys are disabled;
                ' every other flavour disables the keys first and then deletes.
                If Flavour = FlavourType.ReportServer Then

                    CurrentCount = 0
                    IsIndeterminate = False

                    Log.Info("Vorhande Daten werden gelöscht...")

                    For Each tableInfo In dataFile.Tables

                        SetNextProgress(Nothing, 1)

                        ' Tables missing from the target database are skipped, but they still
                        ' advance the progress count.
                        If tableInfo.IsExistsInDB Then ReadInformationSchema.DeleteDataFromTable(dbInfo, tableInfo.TableInfo, Flavour, Log)

                    Next

                    ' Switched back to indeterminate because disabling the keys reports no
                    ' per-table progress.
                    IsIndeterminate = True
                    Log.Info("Realationen werden deaktiviert...")
                    ReadInformationSchema.DisableForeignKeys(dbInfo, dataFile.TableInfos)

                Else
                    IsIndeterminate = True
                    Log.Info("Realationen werden deaktiviert...")
                    ReadInformationSchema.DisableForeignKeys(dbInfo, dataFile.TableInfos)

                    CurrentCount = 0
                    IsIndeterminate = False

                    Log.Info("Vorhande Daten werden gelöscht...")
                    For Each tableInfo In dataFile.Tables

                        SetNextProgress(Nothing, 1)

                        If tableInfo.IsExistsInDB Then ReadInformationSchema.DeleteDataFromTable(dbInfo, tableInfo.TableInfo, Flavour, Log)

                    Next

                End If

                Log.Info("Vorhandene Daten wurden gelöscht.")

            End If

            Log.Info("Daten werden importiert...")

            'Load Tabelle Primärschlüssel auf Dictionary
            Me.LoadTableKeysToDictionary(dataFile)
            ' Checked after each phase; FinalizeCancelImport rolls back and clears the fields, so
            ' the Finally block then has nothing left to release.
            If Cancelrequested Then Return FinalizeCancelImport(Me)
            'Daten in Datenbank importieren
            Me.LoadDataToTables(dataFile)
            If Cancelrequested Then Return FinalizeCancelImport(Me)

            Log.Info("Relationen wieder aktivieren...")
            ' Re-enabled inside the transaction before the commit, for every LoadType.
            ReadInformationSchema.EnableForeignKeys(dbInfo, dataFile.TableInfos)
            dbInfo.CommitTransaction()

            Log.Info("Daten wurden importiert.")
            tempValue = True

        Catch ex As Exception

            ' Only SqlException gets an extra message about timeout or full database; every error
            ' also gets the generic failure message below.
            If ex.GetType = GetType(SqlException) Then
                SQLImportExceptionMessage(Me, TryCast(ex, SqlException))
            End If

            Log.Fatal(ex)
            ShowError(GlobalStrings.MsgImportUnsuccessful, silent)
            ' Rolls back only after the messages are shown; the null check covers failures that
            ' happen before DatabaseInfo is created.
            dbInfo?.RollbackTransaction()

        Finally
            ' Runs on success, failure and cancellation; the null checks avoid disposing twice
            ' after FinalizeCancelImport.
            dumpFile?.Dispose()
            dumpFile = Nothing
            dbInfo?.CloseConnection()
            dbInfo?.Dispose()
            dbInfo = Nothing
        End Try

        Return tempValue

    End Function

    ''' <summary>
    ''' Reads each eligible table's keys in batches through RowReader.ReadKeysNextRows before any
    ''' row data is written; ineligible tables are skipped without a log entry.
    ''' </summary>
    Private Sub LoadTableKeysToDictionary(dataFile As DataDumpFile)
        Log.Info("Keys are being Loaded")
        Me.CurrentCount = 0

        ProgressTextFormat = "Warten auf die Einrichtung der Schlüssel..."
        SubProgressTextFormat = "Einrichten von Schlüsseln {0} von {1}..."

        For Each tableData In dataFile.Tables


            ' Returning early lets StartImport detect the cancellation right after this call.
            If Cancelrequested Then Return
            SetNextProgress(Nothing, 1)
            ' For example, 250 rows give ceil(250/2) = 125 keys per read, while 50 rows give 100,
            ' so the table is read in one pass.
            batchsize = GetBatchSize(tableData.RowCount, RowDataTypes.Keys)

            ' Runs only when table filtering is active and the table came from the text file; the
            ' other tables are skipped here without logging.
            If dataFile.TableFilteringActive AndAlso tableData.TableInfo.FromTextfile Then
                If Not tableData.IsExistsInDB Then
                    Log.WarningFormat("Die Tabelle ""{0}"" ist in der Zieldatenbank nicht vorhanden.", tableData.TableName)
                ElseIf tableData.RowCount = 0 Then
                    Log.InfoFormat("Keine Zeilen zum importieren für Tabelle ""{0}"" vorhanden.", tableData.TableName)
                Else
                    Log.InfoFormat("Einrichten von Schlüsseln für Tabelle {0}...", tableData.TableName)

                    SubMaxCount = tableData.RowCount
                    SubCurrentCount = 0

                    Using reader As RowReader = dataFile.CreateRowReader(tableData)

                        reader.ReadDataStart()
                        Dim finished As Boolean = False
                        ' Runs at least once; the read returns True when no rows remain, which
                        ' ends the loop.
                        Do
                            finished = reader.ReadKeysNextRows(batchsize)
                            SubCurrentCount = reader.CountOfReadedRows
                        Loop While finished = False

                        reader.ReadDataEnd()
                    End Using
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the dump rows of each eligible table into the target, using bulk copy for SqlClient
    ''' and per-row commands for every other provider.
    ''' </summary>
    Private Sub LoadDataToTables(dataFile As DataDumpFile)
        CurrentCount = 0

        ProgressTextFormat = "Importiere Daten in die Tabelle {0} von {1}..."
        SubProgressTextFormat = "Importiere Zeile {0} von {1}..."

        ' The 600-second timeout applies to each per-row statement in the non-SqlClient branch.
        Dim command As DbCommand = dbInfo.CreateDbCommand(600) ' default value is 30 seconds which often is not sufficiant.

        Select Case Provider

            Case ProviderName.SqlClient

                '---------------------
                ' Bulk Copy for MSSQL
                '---------------------

                For Each tableData In dataFile.Tables

                        If Cancelrequested Then Return
                        SetNextProgress(Nothing, 1)

                    ' Tables with binary data are read in quarters and other tables in thirds,
                    ' which keeps each batch of large values smaller.
                    If tableData.HasBinaryData Then
                        batchsize = GetBatchSize(tableData.RowCount, RowDataTypes.Binary)
                    Else
                        batchsize = GetBatchSize(tableData.RowCount, RowDataTypes.DataRows)
                    End If

                    If dataFile.TableFilteringActive AndAlso tableData.TableInfo.FromTextfile Then
                        If Not tableData.IsExistsInDB Then
                            Log.WarningFormat("Die Tabelle ""{0}"" ist in der Zieldatenbank nicht vorhanden.", tableData.TableName)
                        ElseIf tableData.RowCount = 0 Then
                            Log.InfoFormat("Keine Zeilen zum importieren für Tabelle ""{0}"" vorhanden.", tableData.TableName)
                        Else
                            Log.InfoFormat("Importiere Daten für Tabelle {0}...", tableData.TableName)


                            SubMaxCount = tableData.RowCount
                            SubCurrentCount = 0

                            ' Enlisted in the open connection and transaction, so a later rollback
                            ' also undoes the bulk-copied rows.
                            Using bulkCopy As New SqlBulkCopy(DirectCast(dbInfo.Connection, SqlConnection), SqlBulkCopyOptions.Default, DirectCast(dbInfo.Transaction, SqlTransaction))

                                bulkCopy.DestinationTableName = tableData.TableName
                                ' The 180-second limit applies to each WriteToServer call, meaning
                                ' one batch.
                                bulkCopy.BulkCopyTimeout = 180

                                Dim outputTable As DataTable = tableData.CreateDataTable()
                                ' Columns are mapped by name, so column order does not matter, but
                                ' every dump column name must exist in the destination table.
                                For Each outputColumn As DataColumn In outputTable.Columns
                                    bulkCopy.ColumnMappings.Add(outputColumn.ColumnName, outputColumn.ColumnName)
                                Next

                                Using reader As RowReader = dataFile.CreateRowReader(tableData)

                                    reader.ReadDataStart()
                                    Dim finished As Boolean = False
                                    Do
                                        ' For example, 900 rows without binary data give a batch
                                        ' size of 300, so about three reads each followed by one
                                        ' WriteToServer call.
                                        finished = reader.ReadDataNextRows(batchsize)
                                        SubCurrentCount = reader.CountOfReadedRows
                                        bulkCopy.WriteToServer(reader.DataTable)
                                    Loop While finished = False

                                    reader.ReadDataEnd()
                                End Using
                            End Using

                            ' Reports the row count from the dump, not a count returned by the
                            ' server.
                            Log.InfoFormat("{0} Zeilen erfolgreich importiert.", tableData.RowCount)
                        End If
                    Else
                        ' Reached when filtering is inactive or the table did not come from the
                        ' text file.
                        Log.WarningFormat("Datenimport für Tabelle {0} übersprungen.", tableData.TableName)
                    End If

                Next


            Case Else

                '---------------------------
                ' INSERT-, UPDATE-Commands
                '---------------------------

                For Each tableData In dataFile.Tables

                        If Cancelrequested Then Return
                        SetNextProgress(Nothing, 1)

                    If tableData.HasBinaryData Then
                        batchsize = GetBatchSize(tableData.RowCount, RowDataTypes.Binary)
                    Else
                        batchsize = GetBatchSize(tableData.RowCount, RowDataTypes.DataRows)
                    End If


                    If dataFile.TableFilteringActive AndAlso tableData.TableInfo.FromTextfile Then
                        If Not tableData.IsExistsInDB Then
                            Log.WarningFormat("Die Tabelle ""{0}"" ist in der Zieldatenbank nicht vorhanden.", tableData.TableName)
                        ElseIf tableData.RowCount = 0 Then
                            Log.InfoFormat("Keine Zeilen zum importieren für Tabelle ""{0}"" vorhanden.", tableData.TableName)
                        Else
                            Log.InfoFormat("Importiere Daten für Tabelle {0}...", tableData.TableName)


                            SubMaxCount = tableData.RowCount
                            SubCurrentCount = 0

                            ' The same command object is reused for every table, so the previous
                            ' table's parameters must be removed first.
                            command.Parameters.Clear()

                            ' Overwrite can use a plain insert because the tables were cleared
                            ' earlier; Update changes existing rows and Add inserts only the
                            ' missing ones.
                            Select Case Me.LoadType

                                Case Ixtelix.DBExpImp.Api.LoadType.Overwrite
                                    command.CommandText = CreateCmdInsertStmt(tableData)

                                Case Ixtelix.DBExpImp.Api.LoadType.Update
                                    command.CommandText = CreateCmdUpdateStmt(tableData)

                                Case Ixtelix.DBExpImp.Api.LoadType.Add
                                    command.CommandText = CreateCmdInsertIfNotExist(tableData)

                            End Select

                            'Parameter etzen
                            For Each column As ImportDataDetail In tableData

                                Dim parameter As DbParameter = command.CreateParameter()
                                parameter.ParameterName = column.ParamName
                                parameter.Direction = ParameterDirection.Input
                                ' The DbType comes from DataTypeConversion, using the column's
                                ' data type id.
                                parameter.DbType = DataTypeConversion.GetDbType(column.DataTypeString.IdDataType)
                                command.Parameters.Add(parameter)

                            Next


                            ' Resets the row counter before reading; SetNextSubProgress then
                            ' advances it once per executed row.
                            SubMaxCount = tableData.RowCount
                            SubCurrentCount = 0

                            Using reader As RowReader = dataFile.CreateRowReader(tableData)

                                reader.ReadDataStart()
                                Dim finished As Boolean = False
                                Do

                                    ' Reads 50 rows at a time in this branch; the batch size
                                    ' computed above is not passed to this call.
                                    finished = reader.ReadDataNextRows(50)

                                    For Each row As DataRow In reader.DataTable.Rows

                                        SetNextSubProgress(Nothing, 1)

                                        For Each column As ImportDataDetail In tableData
                                            ' Parameters are matched by position (they were added in
                                            ' column order; with ODBC every ParamName is "?") and
                                            ' filled from the column with the same ColumnName.
                                            command.Parameters.Item(tableData.IndexOf(column)).Value = row.Item(column.ColumnName)
                                        Next

                                        'Commande ausführen
                                        command.ExecuteNonQuery()

                                    Next

                                Loop While finished = False


                                reader.ReadDataEnd()
                            End Using

                            ' As in the bulk path, this logs the dump's row count.
                            Log.InfoFormat("{0} Zeilen erfolgreich importiert.", tableData.RowCount)
                        End If

                    Else
                        Log.WarningFormat("Datenimport für Tabelle {0} übersprungen.", tableData.TableName)
                    End If
                Next

        End Select

    End Sub

    Public Async Function StartImp() As Task(Of Boolean)
        ' If the token is already cancelled before the work starts, Task.Run does not run
        ' StartImport and the Await throws a cancellation exception; otherwise cancellation only
        ' takes effect through Cancelrequested polling.
        Return Await Task.Run(AddressOf Me.StartImport, Me.ImportCancellationToken)
    End Function

#End Region

End Class


''' <summary>
''' Helpers that ImportTask uses for cleanup after cancellation, SQL error messages and batch
''' sizing.
''' </summary>
Module ImportTaskExtensions

    ''' <summary>
    ''' Rolls back before closing and disposing, then clears both fields so that StartImport's
    ''' Finally block does no second cleanup; it always returns False, which becomes StartImport's
    ''' result.
    ''' </summary>
    Friend Function FinalizeCancelImport(importTask As ImportTask) As Boolean
        If importTask.dumpFile IsNot Nothing Then importTask.dumpFile.Dispose()
        importTask.dbInfo?.RollbackTransaction()
        importTask.dbInfo?.CloseConnection()
        importTask.dbInfo?.Dispose()
        importTask.dumpFile = Nothing
        importTask.dbInfo = Nothing
        Return False
    End Function

    Friend Sub SQLImportExceptionMessage(importTask As ImportTask, SQLException As SqlException)

        ' Any other error number shows no extra message here.
        Select Case SQLException.Number
            Case -2 ' Time-out erreicht.
                ' The silent flag is passed through, so the message display follows the task's
                ' silent setting.
                ShowInformation(String.Format(GlobalStrings.MsgTimeOutException, importTask.dbInfo.DBName, SQLException.Server), importTask.silent)

            Case 9002, 1105, 1101, 1827 ' Datenbank voll
                ShowInformation(String.Format(GlobalStrings.MsgDBFull, importTask.dbInfo.DBName, SQLException.Server), importTask.silent)

        End Select
    End Sub

    ''' <summary>
    ''' Returns the number of rows to read per batch: 100 for tables under 100 rows, otherwise the
    ''' row count divided by 2, 3 or 4 and rounded up; 1000 rows give 500 for keys, 334 for data
    ''' rows and 250 for binary data.
    ''' </summary>
    Friend Function GetBatchSize(rowCount As Integer, dataType As RowDataTypes) As Integer
        Dim tmpbatchsize As Integer
        Select Case dataType
            Case RowDataTypes.Keys
                If rowCount < 100 Then
                    tmpbatchsize = 100
                Else
                    ' Math.Ceiling returns a Double, which is converted implicitly to Integer on
                    ' assignment.
                    tmpbatchsize = Math.Ceiling(rowCount / 2)
                End If
            Case RowDataTypes.DataRows
                If rowCount < 100 Then
                    tmpbatchsize = 100
                Else
                    tmpbatchsize = Math.Ceiling(rowCount / 3)
                End If

            Case RowDataTypes.Binary
                If rowCount < 100 Then
                    tmpbatchsize = 100
                Else
                    tmpbatchsize = Math.Ceiling(rowCount / 4)
                End If

            Case Else
                ' Any value not handled above yields 0.
                tmpbatchsize = 0

        End Select
        Return tmpbatchsize

    End Function

    ''' <summary>
    ''' Selects the divisor used by GetBatchSize.
    ''' </summary>
    Public Enum RowDataTypes
        Binary
        Keys
        DataRows
    End Enum


End Module
