' Runs a database export as a view model: Start launches a one-second elapsed-time timer and the
' async InitComponent pipeline. That pipeline writes each selected table's name, column and type
' lines and its rows into a dump file in the temp directory, writes binary cells as separate
' files, copies extra file sets, zips the temp directory to the target path and then deletes it.
' The heavy steps run on the thread pool through Task.Run. Every status update goes through a
' Progress(Of ProgressDataflowInfo), whose handler stores the record in ProgressInfo and raises
' PropertyChanged on the context captured at construction. The shared closeWin flag is polled by
' the workers and set when the run ends or is aborted from TryClose, while closeWinFiles marks the
' copy, zip and delete phases. The finally block of InitComponent commits or rolls back the shared
' SingletonPattern instance according to IsSuccessfully.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Ixtelix.Core.Logging
Imports Ixtelix.Data.Info
Imports Ixtelix.Tasks
Imports System.Threading.Tasks
Imports Ixtelix.Data.Core
Imports System.Data.Common
Imports System.Windows.Threading


Public Class NewExportProgressViewModel
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' tableName and maxDataForTable describe the table being exported now; LongRunningMethodExport
    ''' sets them per table, and the status methods read them.
    ''' </summary>
    Private tableName As String
    Private maxDataForTable As Integer
    ''' <summary>
    ''' pathExport is the temp working directory (Arguments.TempDir) holding the dump, BinaryData
    ''' and copied folders; pathExportZip is the target zip path. InitComponent sets both before any
    ''' step uses them.
    ''' </summary>
    Private pathExport As String = String.Empty
    Private pathExportZip As String
    ''' <summary>
    ''' Running row counters across all tables, each incremented once per row read; the field
    ''' countAllData feeds the line total in ExportDatabaseAsync, and countAll is shown in the
    ''' export status.
    ''' </summary>
    Private countAllData As Integer = 0
    Private countAll As Integer = 0
    ''' <summary>
    ''' Elapsed run time kept by DispatcherTimer_Tick, with seconds in seg; LastTask logs it.
    ''' </summary>
    Dim hour As Integer = 0
    Dim min As Integer = 0
    Dim seg As Double = 0
    ''' <summary>
    ''' Rows between status reports and between buffered writes. They are zero until SetVelocity
    ''' runs, and the Mod tests in the row loop need them non-zero.
    ''' </summary>
    Private velocityThread As Integer = 0
    Private velocityFile As Integer = 0

    ''' <summary>
    ''' The timer is created with the field, so it uses the Dispatcher of the thread that constructs
    ''' the view model, and its ticks run there.
    ''' </summary>
    Dim dt As New DispatcherTimer()
    ''' <summary>
    ''' Set once the run has finished or been aborted; the export workers poll it between rows and
    ''' fields and return at once, and TryClose then returns False.
    ''' </summary>
    Private closeWin As Boolean = False
    ''' <summary>
    ''' True only while a copy, zip or delete step runs; during that time TryClose returns True
    ''' without asking the user.
    ''' </summary>
    Private closeWinFiles As Boolean = False
    ''' <summary>
    ''' Raised with "Activate", "Focus" or "Close" for the hosting window to act on.
    ''' </summary>
    Public Event ChangeStateRequested(ByVal action As String)

    ''' <summary>
    ''' Result of the run: overwritten by each table's export, then by LastTask, and read in
    ''' InitComponent's finally to choose Commit or Rollback.
    ''' </summary>
    Friend Property IsSuccessfully As Boolean
    ''' <summary>
    ''' The readers are kept as fields so TryClose can close them to stop an export in progress.
    ''' </summary>
    Private matrixData As DbDataReader
    Private matrixDataFiles As DbDataReader

#Region "CTOR"
    ''' <summary>
    ''' Progress is constructed here, so it captures the current SynchronizationContext;
    ''' constructing on the UI thread makes ProgressChanged and the ProgressInfo updates run there.
    ''' </summary>
    Public Sub New(ByVal args As Arguments)
        Me.Arguments = args
        _Progress = New Progress(Of ProgressDataflowInfo)
        AddHandler _Progress.ProgressChanged, AddressOf ProgressChanged
        InitProgressInfo()
    End Sub

#End Region


#Region "Properties"
    Private _title As String
    Private _Progress As Progress(Of ProgressDataflowInfo)
    Private _ProgressInfo As ProgressDataflowInfo
    Public Property Arguments As Arguments

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' The getter reports a default record while none is stored. Because Progress posts its
    ''' handler, that record arrives later and PropertyChanged announces it, so the first read can
    ''' still return Nothing.
    ''' </summary>
    Public Property ProgressInfo As ProgressDataflowInfo
        Get
            InitProgressInfo()
            Return _ProgressInfo
        End Get
        Set(value As ProgressDataflowInfo)
            ' Reporting the same record again raises no notification.
            If Not Equals(value, _ProgressInfo) Then
                _ProgressInfo = value
                OnPropertyChanged("ProgressInfo")
            End If
        End Set
    End Property

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            If value = _title Then Return
            _title = value
            OnPropertyChanged("Title")
        End Set
    End Property

    Protected ReadOnly Property Progress As IProgress(Of ProgressDataflowInfo)
        Get
            Return _Progress
        End Get
    End Property

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Reports a starting record only while nothing is stored; once a record exists this does
    ''' nothing.
    ''' </summary>
    Private Sub InitProgressInfo()
        If Me._ProgressInfo Is Nothing Then
            Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, "", Nothing, Nothing, Nothing, 0, 1, 0, Nothing, 0, 1, 0, False))
        End If
    End Sub

    ''' <summary>
    ''' Reporting Nothing clears ProgressInfo through ProgressChanged; the next getter read then
    ''' reports the default again.
    ''' </summary>
    Private Sub ResetProgressInfo()
        Progress.Report(Nothing)
    End Sub


#Region "CopyDirectory"
    ''' <summary>
    ''' Runs the copy on the thread pool so the awaiting caller's thread stays free; the Boolean is
    ''' always True, and failures surface as exceptions from the awaited task.
    ''' </summary>
    Private Function LongRunningMethodAsyncCopyDirectory(ByVal sourceDirectoryName As String, ByVal destinationDirectoryName As String) As Task(Of Boolean)
        Return Task.Run(Function() As Boolean
                            Return LongRunningMethodCopyDirectory(sourceDirectoryName, destinationDirectoryName)
                        End Function)
    End Function

    Private Function LongRunningMethodCopyDirectory(ByVal sourceDirectoryName As String, ByVal destinationDirectoryName As String) As Boolean
        Dim countFiles As Integer = 0
        ' Only the source directory path appears in the status; the count argument is not part of
        ' the report.
        SetStatusCopyDirectory(countFiles, sourceDirectoryName)
        UtilsFile.CopyDirectories(sourceDirectoryName, destinationDirectoryName, False)
        Return True
    End Function

    Private Sub SetStatusCopyDirectory(ByVal countFiles As Integer, ByVal fileName As String)
        Progress.Report(New ProgressDataflowInfo(GlobalStrings.CopyingDirectories, Nothing, Nothing, $"{fileName}", Nothing, $"{fileName}", -1, -1, -1, Nothing, -1, -1, -1, True))
    End Sub


#End Region

#Region "CopyFile"
    Private Function LongRunningMethodAsyncCopyFile(ByVal dirListFiles As List(Of String), ByVal destinationPath As String, ByVal rootSourcePath As String) As Task(Of Boolean)
        Return Task.Run(Function() As Boolean
                            Return LongRunningMethodCopyFile(dirListFiles, destinationPath, rootSourcePath)
                        End Function)
    End Function

    ''' <summary>
    ''' Copies the files one at a time and reports before each copy with a 1-based count, so three
    ''' files report 1, 2 and 3; rootSourcePath is passed along with each element.
    ''' </summary>
    Private Function LongRunningMethodCopyFile(ByVal dirListFiles As List(Of String), ByVal destinationPath As String, ByVal rootSourcePath As String) As Boolean
        Dim countFiles As Integer = 0
        For Each element As String In dirListFiles
            countFiles += 1
            SetStatusCopyFile(countFiles, element)
            UtilsFile.CopyFiles(element, destinationPath, rootSourcePath)
        Next
        Return True
    End Function

    Private Sub SetStatusCopyFile(ByVal countFiles As Integer, ByVal fileName As String)
        Progress.Report(New ProgressDataflowInfo(
                        GlobalStrings.CopyingFiles,
                        Nothing, Nothing,
                         fileName,
                        Nothing,
                        GlobalStrings.CopyingFiles, -1, -1, -1, fileName, countFiles, -1, -1, False))
    End Sub


#End Region

#Region "Zip"

    Private Function LongRunningMethodAsyncZip() As Task(Of Boolean)
        Return Task.Run(Function() As Boolean
                            Return LongRunningMethodZip()
                        End Function)
    End Function

    ''' <summary>
    ''' The status is shown first, CleanupSrcDir runs on the temp directory before it is packed, and
    ''' the zip is then written from that directory to pathExportZip.
    ''' </summary>
    Private Function LongRunningMethodZip() As Boolean
        SetStatusZip(0)
        FileExport.CleanupSrcDir(pathExport)
        FileExport.SaveFileToZip(pathExport, pathExportZip)
        Return True
    End Function




    Private Sub SetStatusZip(ByVal countLines As Integer)
        ' The display text carries only the zip's file name and extension in brackets; the full
        ' path is reported as well.
        Dim displayName As String = $"{GlobalStrings.CreatingZipFile}: [{UtilsFile.GetFileNameWithExtension(pathExportZip)}]"
        Progress.Report(New ProgressDataflowInfo(displayName, Nothing, Nothing, $"{pathExportZip}", Nothing, displayName, -1, -1, -1, Nothing, -1, -1, -1, True))
    End Sub

#End Region

#Region "DeleteTempFiles"
    Private Function LongRunningMethodAsyncDeleteTempFiles(ByVal dir As String) As Task(Of Boolean)
        Return Task.Run(Function() As Boolean
                            Return LongRunningMethodDeleteTempFiles(dir)
                        End Function)
    End Function

    ''' <summary>
    ''' Removes the directory passed in, which InitComponent gives as Arguments.TempDir, the same
    ''' directory as pathExport, so this must run only after the zip is written.
    ''' </summary>
    Private Function LongRunningMethodDeleteTempFiles(ByVal dir As String) As Boolean
        SetStatusDeleteTempFiles(dir)
        UtilsFile.DeleteDirectoryForce(dir, False)
        Return True
    End Function


    Private Sub SetStatusDeleteTempFiles(ByVal dir As String)
        Progress.Report(New ProgressDataflowInfo(GlobalStrings.DeletingTemporaryFiles, Nothing, Nothing, $"{dir}", Nothing, GlobalStrings.DeletingTemporaryFiles, -1, -1, -1, Nothing, -1, -1, -1, True))
    End Sub
#End Region

#Region "Export"

    ''' <summary>
    ''' ExportDatabaseAsync awaits each call before starting the next table, so only one worker
    ''' appends to the dump file at a time.
    ''' </summary>
    Private Function LongRunningMethodAsyncExport(ByVal table As TableInfo) As Task(Of Boolean)
        Return Task.Run(Function() As Boolean
                            Return LongRunningMethodExport(table)
                        End Function)
    End Function

    ''' <summary>
    ''' Produces one table section in the dump: three header lines, then the binary files, then one
    ''' line per row. Whenever closeWin stops it, it returns IsSuccessfully instead of True.
    ''' </summary>
    Private Function LongRunningMethodExport(ByVal table As TableInfo) As Boolean
        If closeWin Then
            Return IsSuccessfully
        End If
        ' Rows are counted before reading; this count drives the status maximum and the
        ' RegulateSpeed thresholds, not the loop, which runs until the reader is exhausted.
        maxDataForTable = ReadInformationSchema.GetCountRowsOfTableInfo(table)
        tableName = table.TableName
        Console.WriteLine($"Exporting: TableName[{tableName}], Rows[{maxDataForTable}]")

        ' One Context is reused with three strategies in a fixed order (table name, column names,
        ' data types), so each table section starts with those three lines, which
        ' ExportDatabaseAsync counts as 3 per table.
        Dim context = New Context() With {.DoAlgorithm = New ReadTableNameStrategy()}
        SaveFiles.AddTextToFileDMP(pathExport, CryptedTextIsYes(context.ConvertToMigrationFormat(tableName)))

        context.DoAlgorithm = New ReadColumnNameOfTableStrategy
        SaveFiles.AddTextToFileDMP(pathExport, CryptedTextIsYes(context.ConvertToMigrationFormat(tableName)))

        context.DoAlgorithm = New ReadDataTypeOfTableStrategy
        SaveFiles.AddTextToFileDMP(pathExport, CryptedTextIsYes(context.ConvertToMigrationFormat(tableName)))

        ' Binary cells are written as files before the row data is read.
        ExportTableWithBinaryFiles(table)
        If closeWin Then
            Return IsSuccessfully
        End If

        Dim listData = New List(Of String)
        Dim count As Integer = 0
        Dim countRows As Integer = 0
        matrixData = ReadDataOfTable.GetDataOfTableToDbDataReader(table)
        ' Resets both intervals to 100 for each table, undoing any reduction RegulateSpeed made at
        ' the end of the previous table.
        SetVelocity()

        While matrixData.Read()
            If closeWin Then
                Return IsSuccessfully
            End If
            countAllData += 1
            countAll += 1
            ' count is the number of rows finished before this one, so remaining includes the
            ' current row.
            Dim remaining As Integer = maxDataForTable - count
            RegulateSpeed(remaining)
            ' Each line is "V|" followed by every field with a "|" after each; for the values 5,
            ' DBNull and abc the line is "V|5|NULL|abc|", if the Utils formatters leave those
            ' unchanged.
            Dim rowLine As String = "V|"
            For i As Integer = 0 To matrixData.FieldCount - 1
                If closeWin Then
                    Return IsSuccessfully
                End If
                ' Each field is turned into text and passed through the three Utils formatters
                ' first; the checks below then replace that text for byte arrays, DBNull and
                ' DateTime.
                Dim fieldText As Object = matrixData.GetValue(i)
                fieldText = Utils.FormatingLineBreakText(fieldText.ToString)
                fieldText = Utils.ConvertIfBooleanToString(fieldText.ToString)
                fieldText = Utils.FormatingDelimiters(fieldText.ToString)
                ' A Byte() turns into its type name through ToString, so that text marks a binary
                ' value. It is replaced by the absolute hash of the comma-joined bytes, the same
                ' value ExportTableWithBinaryFiles uses as the file name when the table has no
                ' primary key.
                If fieldText.Equals("System.Byte[]") Then
                    fieldText = Math.Abs(String.Join(",", CType(matrixData.GetValue(i), Byte())).GetHashCode)
                End If
                ' DBNull overrides the earlier text and becomes "NULL"; DateTime columns get a
                ' fixed day-first format with milliseconds that does not depend on the culture.
                If Equals(matrixData.GetValue(i), DBNull.Value) Then
                    fieldText = "NULL"
                ElseIf matrixData.GetFieldType(i) Is GetType(DateTime) Then
                    Dim date1 As Date = CDate(matrixData.GetValue(i))
                    fieldText = date1.ToString("dd.MM.yyyy HH:mm:ss.fff")
                End If
                rowLine &= $"{fieldText}|"
                If closeWin Then
                    Return IsSuccessfully
                End If
            Next
            ' Each row is encrypted on its own when Arguments.Crypted is set.
            listData.Add(CryptedTextIsYes(rowLine))
            countRows += 1
            count += 1

            ' With an interval of 100, status is reported at rows 100, 200 and so on;
            ' RegulateSpeed lowers it near the end so the last rows are still shown.
            If countRows Mod velocityThread = 0 Then
                SetStatusExport(count, countAll)
            End If
            ' Rows are held in listData and written every velocityFile rows. Rows left over are
            ' written after the loop ends.
            If countRows Mod velocityFile = 0 Then
                SaveFiles.AddTextToFileDMP(pathExport, listData)
                listData = New List(Of String)
            End If
            If closeWin Then
                Return IsSuccessfully
            End If
        End While

        If closeWin Then
            Return IsSuccessfully
        End If
        ' Leftovers occur when the reader yields fewer rows than the schema count: with a count of
        ' 500 but only 120 rows read, rows 101 to 120 are written here.
        If listData.Count > 0 Then
            SaveFiles.AddTextToFileDMP(pathExport, listData)
        End If
        matrixData.Close()
        If closeWin Then
            Return IsSuccessfully
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes each binary cell of the table as its own file under BinaryData\table. The file name
    ''' is the first primary key column value, or the hash of the bytes when there is no key, and
    ''' the column name serves as the extension. File columns are read from ordinal 1 on, matched to
    ''' listColumnWithFiles by index.
    ''' </summary>
    Private Sub ExportTableWithBinaryFiles(ByVal table As TableInfo)
        If ReadInformationFiles.ExistFilesOnTable(table) Then
            Dim primaryKeys As String() = ReadInformationSchema.GetPrimaryKey(table.TableName)
            Dim listColumnWithFiles As List(Of String) = ReadInformationFiles.GetColumListWithFiles(table.TableName)
            ' isPk is False both for Nothing and for an empty key array.
            Dim isPk As Boolean = primaryKeys IsNot Nothing AndAlso primaryKeys.Length <> 0
            If Not isPk Then
                matrixDataFiles = ReadDataOfTable.GetFileOfFileStorageToDbDataReaderNotPK(listColumnWithFiles, table)
            Else
                matrixDataFiles = ReadDataOfTable.GetFileOfFileStorageToDbDataReader(primaryKeys(0), listColumnWithFiles, table)
            End If

            Dim row As Integer = 0
            While matrixDataFiles.Read
                Console.WriteLine($"Exporting FILES: TableName[{table.TableName}], Row[{row}]")
                row += 1
                Dim newHash As String = ""
                If isPk Then
                    newHash = matrixDataFiles.GetValue(0).ToString
                End If

                For cell As Integer = 0 To listColumnWithFiles.Count - 1
                    ' A DBNull that cannot be cast to Byte() is swallowed. No file is written for
                    ' that cell and the remaining cells still run; a file that cannot be written
                    ' fails the export.
                    Try
                        Dim binaryData As Object = matrixDataFiles.GetValue(cell + 1)
                        Dim bytes As Byte() = CType(binaryData, Byte())
                        If Not isPk Then
                            newHash = Math.Abs(String.Join(",", bytes).GetHashCode).ToString
                        End If
                        Dim fileNameWithExtension As String = $"{newHash}.{listColumnWithFiles(cell)}"
                        UtilsFile.CreateFile($"{pathExport}\BinaryData\{table.TableName}\{fileNameWithExtension}", bytes)
                    Catch ex As InvalidCastException

                    End Try
                Next
                ' Reports once per row, after all of that row's cells, with maxDataForTable as the
                ' maximum.
                SetStatusExportBinaryData(row, maxDataForTable)
                If closeWin Then
                    Return
                End If
            End While
            matrixDataFiles.Close()
        End If
    End Sub

    ''' <summary>
    ''' When ArgumentsExtension.SkipDialaog is set, each status report also asks the host to
    ''' Activate and Focus the window; countData is this table's rows so far, shown against
    ''' maxDataForTable as in "(300/1000)".
    ''' </summary>
    Private Sub SetStatusExport(ByVal countData As Integer, ByVal countAllData As Integer)
        If ArgumentsExtension.SkipDialaog Then
            OnChangeStateRequested("Activate")
            OnChangeStateRequested("Focus")
        End If

        Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, "",
                                                 $"{GlobalStrings.ExportingTable} [{tableName}] ({countData}/{maxDataForTable})",
                                                 Nothing, Nothing, countData, maxDataForTable, -1,
                                                 $"{GlobalStrings.ExportingTable} [{tableName}]", countAllData, -1, -1, False))
    End Sub
    Private Sub SetStatusExportBinaryData(ByVal countAllData As Integer, ByVal max As Integer)
        Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, $"Binary Data [{tableName}]",
                                                 Nothing,
                                                 Nothing,
                                                 Nothing, countAll, max, -1,
                                                 $"Table Name [{tableName}]", -1, -1, -1, False))
    End Sub

#End Region

#Region "CloseWin"

    ''' <summary>
    ''' Decides whether the window may close: during copy, zip or delete steps it allows it without
    ''' asking, after the run ended or was aborted it refuses, and otherwise it asks the user. A Yes
    ''' allows closing; a No calls CloseConsole with Arguments.Silent.
    ''' </summary>
    Friend Function TryClose() As Boolean
        Dim canClose As Boolean
        If closeWinFiles Then
            canClose = True
        ElseIf closeWin Then
            Return False
        Else
            Utils.Log.Debug("Window_Closing: Press")
            Try
                If Utils.QuestionError(GlobalStrings.AreYouReallyWantToClose, GlobalStrings.Closing) Then
                    canClose = True
                Else
                    ArgumentsExtension.CloseConsole(Arguments.Silent)
                End If
            Catch ex As Exception
                ' If the question itself throws, the run is aborted: the result becomes failed,
                ' closeWin stops the workers at their next check, the timer stops, and closing the
                ' readers ends their Read loops. canClose stays False.
                IsSuccessfully = False
                closeWin = True
                dt.[Stop]()
                If matrixData IsNot Nothing Then
                    matrixData.Close()
                End If
                If matrixDataFiles IsNot Nothing Then
                    matrixDataFiles.Close()
                End If
            End Try
        End If
        Return canClose
    End Function

#End Region

#Region "Thread"
    ''' <summary>
    ''' Final step after the temp directory is deleted: it logs the run, stops the timer, and
    ''' reports and shows success with the zip path. Any exception deletes pathExport and marks the
    ''' run failed. Past the first check, closeWin is set and Close requested, and InitComponent's
    ''' finally requests Close again.
    ''' </summary>
    Private Function LastTask() As Boolean
        Try
            If closeWin Then
                Return IsSuccessfully
            End If
            Utils.Log.Debug("Crypted: " + Arguments.Crypted.ToString)
            Utils.Log.Debug("Total Time: " + $"{hour} : {min} : {seg}")
            Utils.Log.Debug("Zip created: " + GlobalStrings.ExportedSuccessfully)
            Utils.Log.Debug("Exported: " + GlobalStrings.ExportedSuccessfully)
            dt.[Stop]()
            Progress.Report(New ProgressDataflowInfo(Nothing, GlobalStrings.ExportedSuccessfully,
                                                     Nothing,
                                                     Nothing,
                                                     Nothing, GlobalStrings.ExportedSuccessfully, -1, -1, -1, Nothing, -1, -1, -1, False))
            Utils.ShowInformation($"{GlobalStrings.ExportedSuccessfully}{vbCrLf}{vbCrLf}Path: {pathExportZip}{vbCrLf}", Arguments.Silent)
        Catch ex As Exception
            UtilsFile.DeleteDirectory(pathExport)
            IsSuccessfully = False
            closeWinFiles = False
            Utils.Log.[Error](ex)
            Utils.MessageError(Utils.LogCatchToString(ex), Arguments.Silent)
            Utils.MessageError(ex.ToString, Arguments.Silent)
        End Try

        closeWin = True
        OnChangeStateRequested("Close")
        Return IsSuccessfully
    End Function

#End Region

#End Region

#Region "BinaryData"
    ''' <summary>
    ''' Creates BinaryData\&lt;table&gt; in the temp directory for each table with file columns,
    ''' before any export, because ExportTableWithBinaryFiles writes its files into those folders.
    ''' </summary>
    Private Sub CreateFolderWithFiles(ByVal tableInfos As TableInfoCollection)
        Dim listTablesWithFilesOnTable As List(Of String) = ReadInformationFiles.GetListTablesWithFilesOnTable(tableInfos)
        For Each element As String In listTablesWithFilesOnTable
            UtilsFile.CreateDirectory($"{pathExport}\BinaryData\{element}")
            Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, $"{pathExport}\BinaryData\{element}", Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, False))
        Next

    End Sub
#End Region

#Region "Crypted"
    ''' <summary>
    ''' A new EncryptData is created per call; with Crypted off, the text passes through unchanged.
    ''' </summary>
    Private Function CryptedTextIsYes(ByVal value As String) As String
        If Arguments.Crypted Then
            Dim edInfo As New EncryptData()
            Return edInfo.Encrypt(value, Arguments.Silent)
        Else
            Return value
        End If
    End Function
#End Region

#Region "Velocity"
    ''' <summary>
    ''' Both branches set the same values, so Crypted does not change the intervals.
    ''' </summary>
    Private Sub SetVelocity()
        If Arguments.Crypted Then
            velocityThread = 100
            velocityFile = 100
        Else
            velocityThread = 100
            velocityFile = 100
        End If
    End Sub
    ''' <summary>
    ''' Shrinks both intervals once the rows left drop below the current write interval: below 100
    ''' they become 10, and below 10 they become 1. For 250 counted rows, rows 1 to 151 use 100 with
    ''' a write at row 100; from row 152 (99 left) writes come every 10 rows, at 160 through 240;
    ''' from row 242 (9 left) each row is written and reported at once. The intervals grow back only
    ''' when SetVelocity runs for the next table.
    ''' </summary>
    Private Sub RegulateSpeed(ByVal residue As Integer)
        If residue < velocityFile Then
            If residue < 10 Then
                velocityFile = 1
                velocityThread = 1
            Else
                velocityFile = 10
                velocityThread = 10
            End If
        End If

    End Sub

#End Region

#Region "ProgressBar"
    ''' <summary>
    ''' Puts the same maximum into two places of the progress record; it is used before each copy
    ''' step with the number of files to copy.
    ''' </summary>
    Private Sub SameMaxProgressBar(ByVal max As Integer)
        Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, max, -1, Nothing, -1, max, -1, False))
    End Sub
#End Region

#Region "OnChangeStateRequested"
    Private Sub OnChangeStateRequested(ByVal action As String)
        RaiseEvent ChangeStateRequested(action)
    End Sub

#End Region

#Region "PropertyChanged"
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "DispatchTimer"
    ''' <summary>
    ''' Runs once a second on the dispatcher thread: seg rolls into min at 60 and min into hour at
    ''' 60, so after 3661 ticks the text reads "1 : 1 : 1". The values are not zero-padded.
    ''' </summary>
    Public Sub DispatcherTimer_Tick(sender As Object, e As EventArgs)
        Dim time As String
        seg += 1
        If seg.Equals(60) Then
            seg = 0
            min += 1
        End If

        If min.Equals(60) Then
            min = 0
            hour += 1
        End If
        time = $"{hour} : {min} : {seg}"
        Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, time, Nothing, -1, -1, -1, Nothing, -1, -1, -1, False))
    End Sub

#End Region

#Region "Start"
    ''' <summary>
    ''' Hooks and starts the one-second timer, then calls InitComponent without awaiting, so Start
    ''' returns while the export runs; handlers for ChangeStateRequested and PropertyChanged should
    ''' be attached before this.
    ''' </summary>
    Friend Sub Start()
        AddHandler dt.Tick, AddressOf DispatcherTimer_Tick
        dt.Interval = New TimeSpan(0, 0, 1)
        dt.Start()
        InitComponent(Arguments.TblNamesList, Arguments.ImpexName)
    End Sub
#End Region

#Region "ProgressChanged"
    ''' <summary>
    ''' Runs on the context captured by _Progress; assigning through the property raises
    ''' PropertyChanged when the record differs.
    ''' </summary>
    Private Sub ProgressChanged(ByVal sender As Object, ByVal e As ProgressDataflowInfo)
        ProgressInfo = e
    End Sub
#End Region

#Region "AsyncExportAsync"
    ''' <summary>
    ''' An empty table list is reported and then thrown, so the catch and finally treat it as a
    ''' failure. The finally commits or rolls back by IsSuccessfully, resets the singleton, sets
    ''' closeWin and requests Close, also after the early return taken when the export was aborted.
    ''' </summary>
    Async Sub InitComponent(ByVal tableList As TableInfoCollection, ByVal path As String)
        Title = $"{GlobalStrings.Export} [{Arguments.DbName}]"
        If Utils.HasWpf Then UIHelper.SetWaitCursor()

        Dim listString As String = Utils.ConvertListToString(Utils.ConvertTableInfoToListString(tableList), ", ")

        Utils.Log.Info("Execute migration of database")
        Utils.Log.Info(ArgumentsExtension.Print(Arguments))
        Utils.Log.Info("Export")
        Utils.Log.Info("Table List: " + listString)
        Utils.Log.Info("Path Export: " + path)
        ' The process working set is adjusted, with -1 for both sizes, only on Windows NT
        ' platforms.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then ProcessWorking.SetProcessWorkingSetSize(ProcessWorking.GetCurrentProcess(), -1, -1)
        Try
            ' Shows the information the table to export
            If tableList.Count = 0 Then
                Utils.ShowError(GlobalStrings.InsertATableToStartTheExport, Arguments.Silent)
                Throw New InvalidOperationException(GlobalStrings.InsertATableToStartTheExport)
            End If

            Me.pathExportZip = path
            Me.pathExport = Arguments.TempDir

            CreateFolderWithFiles(tableList)
            ' This local hides the field of the same name: it is the schema total of rows across
            ' all selected tables, used as the overall maximum, while the field counts rows
            ' actually read.
            Dim countAllData As Integer = ReadInformationSchema.GetCountRowOfMultipleTables(tableList)
            Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, $"DataBase [{Arguments.DbName}]", -1, -1, -1, Nothing, -1, countAllData, -1, False))

            Utils.Log.Debug("Starting: AsyncTask Export")
            ' If TryClose aborted the export, the remaining steps are skipped, and the finally
            ' rolls back because TryClose set IsSuccessfully to False.
            Me.IsSuccessfully = Await ExportDatabaseAsync(tableList)
            If closeWin Then
                Return
            End If
            ' Extra files are copied into the temp directory before it is zipped, and the temp
            ' directory is deleted only after the zip exists.
            Await FilesAndDirectoryCopyAsync()

            Await AsyncZip()

            Await AsyncDeleteTempFiles(Arguments.TempDir)

            Me.IsSuccessfully = LastTask()
        Catch ex As Exception
            Utils.Log.[Error](ex)
            IsSuccessfully = False
            If Utils.HasWpf Then Utils.MessageError(Utils.LogCatchToString(ex), Arguments.Silent)
            Utils.ShowError($"[{GlobalStrings.Export}]{vbCrLf}{ex.Message}", Arguments.Silent)
        Finally
            If IsSuccessfully Then
                SingletonPattern.GetInstance.Commit()
            Else
                SingletonPattern.GetInstance.Rollback()
            End If
            SingletonPattern.RebootInstance()
            closeWin = True
            OnChangeStateRequested("Close")
            If Utils.HasWpf Then UIHelper.RemoveWaitCursor()
        End Try
    End Sub

#End Region

#Region "AsyncTask"
    ''' <summary>
    ''' For each of the Zip, Bab and Rpt sets, a non-empty file list takes precedence over the
    ''' directory, and with neither the set is skipped. The files land in ZipDir, BabDir or RptDir
    ''' in the temp directory, so they end up in the zip. In the directory case the maximum comes
    ''' from Directory.GetFiles, which counts only top-level files.
    ''' </summary>
    Private Async Function FilesAndDirectoryCopyAsync() As Task
        If Arguments.ZipFileList IsNot Nothing AndAlso Arguments.ZipFileList.Count > 0 Then
            SameMaxProgressBar(Arguments.ZipFileList.Count)
            Await AsyncCopyFile(Arguments.ZipFileList, $"{pathExport}\ZipDir", Arguments.ZipDir)
        ElseIf Not String.IsNullOrEmpty(Arguments.ZipDir) Then
            SameMaxProgressBar(Directory.GetFiles(Arguments.ZipDir).Count)
            Await AsyncCopyDirectory(Arguments.ZipDir, $"{pathExport}\ZipDir")
        End If
        If Arguments.BabFileList IsNot Nothing AndAlso Arguments.BabFileList.Count > 0 Then
            SameMaxProgressBar(Arguments.BabFileList.Count)
            Await AsyncCopyFile(Arguments.BabFileList, $"{pathExport}\BabDir", Arguments.BabDir)
        ElseIf Not String.IsNullOrEmpty(Arguments.BabDir) Then
            SameMaxProgressBar(Directory.GetFiles(Arguments.BabDir).Count)
            Await AsyncCopyDirectory(Arguments.BabDir, $"{pathExport}\BabDir")
        End If
        If Arguments.RptFileList IsNot Nothing AndAlso Arguments.RptFileList.Count > 0 Then
            SameMaxProgressBar(Arguments.RptFileList.Count)
            Await AsyncCopyFile(Arguments.RptFileList, $"{pathExport}\RptDir", Arguments.RptDir)
        ElseIf Not String.IsNullOrEmpty(Arguments.RptDir) Then
            SameMaxProgressBar(Directory.GetFiles(Arguments.RptDir).Count)
            Await AsyncCopyDirectory(Arguments.RptDir, $"{pathExport}\RptDir")
        End If

    End Function

#Region "FilesCopy"
    ''' <summary>
    ''' closeWinFiles stays True while the copy is awaited, and the copy is bracketed by reports
    ''' whose last flag is True before and False after.
    ''' </summary>
    Private Async Function AsyncCopyDirectory(ByVal sourceDirectoryName As String, ByVal destinationDirectoryName As String) As Task(Of Boolean)
        Dim status As Boolean
        Console.WriteLine("Copying Directories")
        closeWinFiles = True
        Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, True))
        status = Await LongRunningMethodAsyncCopyDirectory(sourceDirectoryName, destinationDirectoryName)
        closeWinFiles = False
        Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, False))
        Return status
    End Function


    ''' <summary>
    ''' No bracketing reports are sent here; SetStatusCopyFile reports each file instead.
    ''' </summary>
    Private Async Function AsyncCopyFile(ByVal dirListFiles As List(Of String), ByVal destinationPath As String, ByVal rootSourcePath As String) As Task(Of Boolean)
        Console.WriteLine("Copying files")

        closeWinFiles = True
        Dim status As Boolean = Await LongRunningMethodAsyncCopyFile(dirListFiles, destinationPath, rootSourcePath)
        closeWinFiles = False
        Return status
    End Function
#End Region

#Region "Zip"

    ''' <summary>
    ''' The zip step is bracketed by closeWinFiles and by the True and False flag reports, as the
    ''' directory copy is.
    ''' </summary>
    Private Async Function AsyncZip() As Task(Of Boolean)
        Console.WriteLine("Compressing files")
        closeWinFiles = True
        Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, True))
        Dim status As Boolean = Await LongRunningMethodAsyncZip()
        Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, False))
        closeWinFiles = False
        Return status
    End Function
#End Region

#Region "DeleteTempFiles"
    ''' <summary>
    ''' Follows the same bracketing as the zip step, for the deletion of the given directory.
    ''' </summary>
    Private Async Function AsyncDeleteTempFiles(ByVal dir As String) As Task(Of Boolean)
        Console.WriteLine("Delete Temp Files")
        Dim status As Boolean
        closeWinFiles = True
        Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, True))
        status = Await LongRunningMethodAsyncDeleteTempFiles(dir)
        closeWinFiles = False
        Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, False))
        Return status
    End Function

#End Region

#Region "Export"
    ''' <summary>
    ''' Writes two dump header lines, then exports the tables one after another, each awaited;
    ''' IsSuccessfully ends up holding the last table's result.
    ''' </summary>
    Private Async Function ExportDatabaseAsync(ByVal selectedItems As TableInfoCollection) As Task(Of Boolean)
        If closeWin Then
            Return IsSuccessfully
        End If
        Dim count As Integer = 0
        SaveFiles.AddTextToFileDMP(pathExport, CryptedTextIsYes("# Uncompilierte Datei"))
        SaveFiles.AddTextToFileDMP(pathExport, CryptedTextIsYes(New ReadDatabaseName().ConvertDatabaseNameToMigrationFormat(Arguments.DumpHeader, Arguments)))
        For Each tableInfo As TableInfo In selectedItems
            count += 1
            Progress.Report(New ProgressDataflowInfo($"{GlobalStrings.ExportingTable} [{tableInfo.TableName}] - {GlobalStrings.FoundTables} ({count}/{selectedItems.Count})", Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, False))
            IsSuccessfully = Await LongRunningMethodAsyncExport(tableInfo)
            Utils.Log.Debug("Exported table: " + tableInfo.TableName)
        Next

        Utils.Log.Debug("Finish: AsyncTask Export")
        ' Expected line count of the dump: rows read, plus three header lines per table and the
        ' two opening lines; for 2 tables with 500 rows read, 500 + 6 + 2 = 508.
        Dim maxLinesFile As Integer = countAllData + Arguments.TblNamesList.Count * 3 + 2
        SaveFiles.SaveFileSTA(pathExport, maxLinesFile)

        Dim path As String = $"{pathExport}\table_names.txt"
        ' The table names go into table_names.txt, separated with '|', inside the temp directory,
        ' so the list is packed into the zip.
        Arguments.TblNamesList.SaveAsTxt(path, "|"c)

        Return IsSuccessfully
    End Function

#End Region

#End Region

End Class
