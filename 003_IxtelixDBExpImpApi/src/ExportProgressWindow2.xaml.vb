' Drives a WPF progress window that exports a set of database tables into a temporary directory,
' copies extra file sets into it, zips the result and deletes the directory. Loaded starts a
' one-second elapsed-time timer and calls InitComponent, which awaits each phase in order: table
' export, file and directory copy, zip, temp deletion and LastTask. InitComponent then commits or
' rolls back the SingletonPattern instance according to IsSuccessfully. Heavy work runs on
' Task.Run threads and sends status back through Dispatcher.Invoke to methods that report a new
' ProgressDataflowInfo, which ProgressChanged binds to ExpProgressControl. The closeWin flag makes
' the workers stop early, and closeWinFiles keeps the window from closing during copy, zip and
' delete.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Imports Ixtelix.Core
Imports Ixtelix.Core.Logging
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info
Imports Ixtelix.Tasks
Imports Ixtelix.Core.Utils


Public Class ExportProgressWindow2
#Region "Windows Elements"
  ''' <summary>
  ''' Holds the export outcome. ExportDatabaseAsync overwrites it with each table's result, so the
  ''' last table wins, and LastTask then sets it. InitComponent's Finally commits when it is True
  ''' and rolls back otherwise.
  ''' </summary>
  Friend Property IsSuccessfully As Boolean
  Public Property Arguments As Arguments
#End Region

#Region "Declaration"
  ''' <summary>
  ''' Temporary working directory, taken from Arguments.TempDir in InitComponent. The dump lines,
  ''' the BinaryData folders and the copied ZipDir, BabDir and RptDir trees are assembled here
  ''' before it is zipped and deleted.
  ''' </summary>
  Dim pathExport As String = String.Empty
  ''' <summary>
  ''' Target path of the zip, set from InitComponent's path argument (Arguments.ImpexName when
  ''' started from Loaded).
  ''' </summary>
  Private pathExportZip As String
  ''' <summary>
  ''' Both counters rise by one per exported data row across all tables. countAllData feeds the line
  ''' total passed to SaveFileSTA, and countAll feeds the overall progress bar.
  ''' </summary>
  Private countAllData As Integer = 0
  Private countAll As Integer = 0
  ''' <summary>
  ''' Elapsed time, advanced only by DispatcherTimer_Tick and logged by LastTask.
  ''' </summary>
  Private hour As Int32 = 0
  Private min As Int32 = 0
  Private seg As Double = 0
  ''' <summary>
  ''' Row intervals: a UI status is sent every velocityThread rows and the line buffer is flushed
  ''' every velocityFile rows. SetVelocity resets them for each table and RegulateSpeed lowers them
  ''' near the table's end.
  ''' </summary>
  Private velocityThread As Int32 = 0
  Private velocityFile As Int32 = 0
  ''' <summary>
  ''' Ticks once per second on the UI thread after Loaded starts it; stopped by LastTask or by the
  ''' failure path of Window_Closing.
  ''' </summary>
  Private dt As New System.Windows.Threading.DispatcherTimer()
  ''' <summary>
  ''' Stop flag polled by the export worker between rows and fields; when True, the worker returns
  ''' early and InitComponent skips the remaining phases. LastTask sets it before closing so that
  ''' Window_Closing does not prompt.
  ''' </summary>
  Private closeWin As Boolean = False
  ''' <summary>
  ''' While True, Window_Closing cancels every close request; it is set around the copy, zip and
  ''' delete phases.
  ''' </summary>
  Private closeWinFiles As Boolean = False
  ''' <summary>
  ''' Open readers are kept in fields so that Window_Closing can close them from the UI thread when
  ''' it aborts the run.
  ''' </summary>
  Private matrixData As Common.DbDataReader
  Private matrixDataFiles As Common.DbDataReader
#End Region

#Region "Progress Helper"

  ''' <summary>
  ''' Progress(Of T) captures the synchronization context of the thread that creates it, here the UI
  ''' thread. ProgressChanged therefore runs there, and Report calls from any thread are posted to
  ''' it rather than run inline.
  ''' </summary>
  Private _Progress As Progress(Of ProgressDataflowInfo)
  Private _ProgressInfo As ProgressDataflowInfo

  ''' <summary>
  ''' Reading this may post an initial report. The backing field is filled only when the posted
  ''' ProgressChanged callback runs, so it can still be Nothing right after the first read.
  ''' </summary>
  Protected ReadOnly Property ProgressInfo() As ProgressDataflowInfo
    Get
      InitProgressInfo()

      Return _ProgressInfo
    End Get
  End Property

  Protected ReadOnly Property Progress() As IProgress(Of ProgressDataflowInfo)
    Get
      Return _Progress
    End Get
  End Property

#End Region

#Region "Constructors"
  Public Sub New(ByVal args As Arguments)
    InitializeComponent()
    Me.Arguments = args
    ' Created here on the UI thread so its captured context is the window's dispatcher. It must
    ' exist before InitProgressInfo, which reports through it.
    _Progress = New Progress(Of ProgressDataflowInfo)()
    AddHandler _Progress.ProgressChanged, AddressOf ProgressChanged
    InitProgressInfo()
  End Sub

#End Region

  ''' <summary>
  ''' Posts a blank ProgressDataflowInfo (empty third slot, maxima of 1) only while nothing has been
  ''' bound yet.
  ''' </summary>
  Private Sub InitProgressInfo()
    If Me._ProgressInfo Is Nothing Then
      Me.Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, "", Nothing, Nothing, Nothing, 0, 1, 0, Nothing, 0, 1, 0, False))
    End If
  End Sub

  ''' <summary>
  ''' Reporting Nothing ends with ExpProgressControl's DataContext set to Nothing once
  ''' ProgressChanged runs.
  ''' </summary>
  Private Sub ResetProgressInfo()
    Me.Progress.Report(Nothing)
  End Sub

#Region "Task: CopyDirectory"

  ''' <summary>
  ''' Runs the copy on a thread-pool thread; an exception thrown there surfaces at the Await in
  ''' AsyncCopyDirectory and reaches InitComponent's Catch.
  ''' </summary>
  Private Function LongRunningMethodAsyncCopyDirectory(ByVal sourceDirectoryName As String, ByVal destinationDirectoryName As String) As Task(Of Boolean)
    Return Task.Run(Function() LongRunningMethodCopyDirectory(sourceDirectoryName, destinationDirectoryName))
  End Function

  Private Function LongRunningMethodCopyDirectory(ByVal sourceDirectoryName As String, ByVal destinationDirectoryName As String) As Boolean
    Dim countFiles As Int32 = 0
    ' A single status with count 0 is sent before the copy, because CopyDirectories is called as
    ' one step. Invoke blocks this worker until the UI has handled it.
    Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Loaded, New Action(Of Int32, String)(AddressOf SetStatusCopyDirectory), countFiles, sourceDirectoryName)
    UtilsFile.CopyDirectories(sourceDirectoryName, destinationDirectoryName, False)
    Return True
  End Function

  Private Sub SetStatusCopyDirectory(ByVal countFiles As Int32, ByVal fileName As String)
    Progress.Report(
    New ProgressDataflowInfo(GlobalStrings.CopyingDirectories, Nothing, Nothing, $"{fileName}", Nothing, $"{fileName}", -1, -1, -1, Nothing, -1, -1, -1, True))
  End Sub

#End Region

#Region "Task: CopyFile"

  Private Function LongRunningMethodAsyncCopyFile(ByVal dirListFiles As List(Of String), ByVal destinationPath As String, ByVal rootSourcePath As String) As Task(Of Boolean)
    Return Task.Run(Function() LongRunningMethodCopyFile(dirListFiles, destinationPath, rootSourcePath))
  End Function

  ''' <summary>
  ''' Copies the listed files one by one and reports the 1-based index before each copy. For three
  ''' files the bar reads 1, 2 and 3 against the maximum set earlier by SameMaxProgressBar.
  ''' </summary>
  Private Function LongRunningMethodCopyFile(ByVal dirListFiles As List(Of String), ByVal destinationPath As String, ByVal rootSourcePath As String) As Boolean
    Dim countFiles As Int32 = 0
    For Each fileName In dirListFiles
      countFiles += 1
      Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Loaded, New Action(Of Int32, String)(AddressOf SetStatusCopyFile), countFiles, fileName)
      UtilsFile.CopyFiles(fileName, destinationPath, rootSourcePath)
    Next

    Return True
  End Function

  Private Sub SetStatusCopyFile(ByVal countFiles As Int32, ByVal fileName As String)
    Progress.Report(
    New ProgressDataflowInfo(GlobalStrings.CopyingFiles, Nothing, Nothing, fileName, Nothing, GlobalStrings.CopyingFiles, -1, -1, -1, fileName, countFiles, -1, -1, False))
  End Sub

#End Region

#Region "Task: Zip"

  Private Function LongRunningMethodAsyncZip() As Task(Of Boolean)
    Return Task.Run(Function() LongRunningMethodZip())
  End Function

  ''' <summary>
  ''' Runs off the UI thread: the status goes first, and then CleanupSrcDir is applied to the temp
  ''' directory before SaveFileToZip packs it into pathExportZip. The zip therefore reflects the
  ''' directory after that step.
  ''' </summary>
  Private Function LongRunningMethodZip() As Boolean
    Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Loaded, New Action(Of Int32)(AddressOf SetStatusZip), 0)
    FileExport.CleanupSrcDir(pathExport)
    FileExport.SaveFileToZip(pathExport, pathExportZip)
    Return True
  End Function

  Private Sub SetStatusZip(ByVal countLines As Int32)
    ' Shows only the target's file name: a target ending in export.zip gives the CreatingZipFile
    ' text followed by ": [export.zip]". The full path goes in the fourth slot.
    Dim msg As String = String.Format("{0}: [{1}]", GlobalStrings.CreatingZipFile, UtilsFile.GetFileNameWithExtension(pathExportZip))
    Progress.Report(
    New ProgressDataflowInfo(msg, Nothing, Nothing, $"{pathExportZip}", Nothing, msg, -1, -1, -1, Nothing, -1, -1, -1, True))

  End Sub

#End Region

#Region "Task: DeleteTempFiles"

  Private Function LongRunningMethodAsyncDeleteTempFiles(ByVal dir As String) As Task(Of Boolean)
    Return Task.Run(Function() LongRunningMethodDeleteTempFiles(dir))
  End Function

  ''' <summary>
  ''' Called with Arguments.TempDir, which is also pathExport, so this removes the whole working
  ''' tree after the zip has been written.
  ''' </summary>
  Private Function LongRunningMethodDeleteTempFiles(ByVal dir As String) As Boolean
    Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Loaded, New Action(Of String)(AddressOf SetStatusDeleteTempFiles), dir)
    UtilsFile.DeleteDirectoryForce(dir, False)
    Return True
  End Function

  Private Sub SetStatusDeleteTempFiles(ByVal dir As String)
    Progress.Report(
    New ProgressDataflowInfo(GlobalStrings.DeletingTemporaryFiles, Nothing, Nothing, $"{dir}", Nothing, GlobalStrings.DeletingTemporaryFiles, -1, -1, -1, Nothing, -1, -1, -1, True))
  End Sub

#End Region

#Region "Task: ExportTable"
  Dim maxDataForTable As Integer
  Dim tableName As String

  Private Function LongRunningMethodAsyncExport(ByVal table As TableInfo) As Task(Of Boolean)
    Return Task.Run(Function() LongRunningMethodExport(table))
  End Function

  ''' <summary>
  ''' Runs on a thread-pool thread for one table. It writes three header lines from the Context
  ''' strategies, then the table's binary files, then one "V|" line per row. Rows are buffered and
  ''' appended to the dump in batches, and every early return hands back IsSuccessfully rather than
  ''' True.
  ''' </summary>
  Private Function LongRunningMethodExport(ByVal table As TableInfo) As Boolean
    If closeWin Then
      Return IsSuccessfully
    End If
    '# Max rows for this table 
    maxDataForTable = ReadInformationSchema.GetCountRowsOfTableInfo(table)
    tableName = table.TableName
    Console.WriteLine($"Exporting: TableName[{tableName}], Rows[{maxDataForTable}]")
    Dim context = New Context() With {
      .DoAlgorithm = New ReadTableNameStrategy()
    }

    ' The same Context object is reused with a different strategy for each header line. Each line
    ' is encrypted on its own when Arguments.Crypted is set.
    SaveFiles.AddTextToFileDMP(pathExport, CryptedTextIsYes(context.ConvertToMigrationFormat(tableName)))
    context.DoAlgorithm = New ReadColumnNameOfTableStrategy()
    SaveFiles.AddTextToFileDMP(pathExport, CryptedTextIsYes(context.ConvertToMigrationFormat(tableName)))
    context.DoAlgorithm = New ReadDataTypeOfTableStrategy()
    SaveFiles.AddTextToFileDMP(pathExport, CryptedTextIsYes(context.ConvertToMigrationFormat(tableName)))

    ' Binary columns are written as separate files before the row lines. That step can also stop
    ' on closeWin, hence the check right after it.
    ExportTableWithBinaryFiles(table)
    If closeWin Then
      Return IsSuccessfully
    End If

    Dim bufferLines As New List(Of String)
    Dim countBinaryFiles As Integer = 0
    Dim count As Integer = 0
    ' Kept in the field rather than a local so that Window_Closing can close it.
    matrixData = ReadDataOfTable.GetDataOfTableToDbDataReader(table)
    ' Resets both intervals to 100 for each table, because RegulateSpeed may have lowered them on
    ' the previous table.
    SetVelocity()
    While matrixData.Read
      If closeWin Then
        Return IsSuccessfully
      End If

      countAllData += 1
      countAll += 1
      ' residue counts the rows still expected, including this one. For a 250-row table, row 152
      ' has residue 99, so the intervals drop to 10 and flushes happen at rows 160, 170 … 240. Row
      ' 242 has residue 9, so from then on every row is flushed and reported. Rows 101 to 159 wait
      ' in the buffer until row 160.
      Dim residue As Integer = maxDataForTable - count
      RegulateSpeed(residue)
      ' Each row line starts with "V|" and each field adds a trailing "|". Fields 5, "abc" and
      ' DBNull give "V|5|abc|NULL|" if the formatting helpers leave them unchanged.
      Dim oneLine As String = "V|"
      For i As Integer = 0 To matrixData.FieldCount - 1
        If closeWin Then
          Return IsSuccessfully
        End If

        ' Each value passes through line-break, boolean and delimiter formatting as text, so from
        ' here on value holds a String.
        Dim value As Object = matrixData.GetValue(i)

        '# Formating Line Break
        value = Utils.FormatingLineBreakText(value.ToString)
        '# Formating Boolean
        value = Utils.ConvertIfBooleanToString(value.ToString)
        '# Formating Delimiters
        value = Utils.FormatingDelimiters(value.ToString)
        ' A byte array turns into its type name as text. When the helpers leave that name intact,
        ' it is replaced by the absolute hash of the comma-joined bytes. The no-primary-key branch
        ' of ExportTableWithBinaryFiles names files with the same hash.
        If value.Equals("System.Byte[]") Then
          value = Math.Abs(String.Join(",", CType(matrixData.GetValue(i), Byte())).GetHashCode)
        End If
        ' Empty results, including DBNull, whose text is empty, are written as the literal NULL.
        ' An empty string and a database null therefore look the same in the dump.
        If String.IsNullOrEmpty(value.ToString) Then
          value = "NULL"
        End If

        oneLine += $"{value}|"

        If closeWin Then
          Return IsSuccessfully
        End If
      Next

      ' Encryption is applied per line before buffering, so each buffered entry is one complete,
      ' separately encrypted row.
      bufferLines.Add(CryptedTextIsYes(oneLine))
      ' Despite its name, this counts rows of the current table; it is the value tested against
      ' both intervals.
      countBinaryFiles = countBinaryFiles + 1
      count += 1

      ' Dispatcher.Invoke with Send priority blocks this worker until the UI has updated. It
      ' passes the per-table count and the running total across tables.
      If countBinaryFiles Mod velocityThread = 0 Then
        Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, New Action(Of Integer, Integer)(AddressOf SetStatusExport), count, countAll)
      End If

      If countBinaryFiles Mod velocityFile = 0 Then
        SaveFiles.AddTextToFileDMP(pathExport, bufferLines)
        bufferLines = New List(Of String)
      End If

      If closeWin Then
        Return IsSuccessfully
      End If
    End While

    If closeWin Then
      Return IsSuccessfully
    End If
    ' Writes rows the batching left behind. For example, a reader returning 150 rows for an
    ' expected 250 keeps the intervals at 100, so rows 101 to 150 are written here.
    If bufferLines.Count > 0 Then
      SaveFiles.AddTextToFileDMP(pathExport, bufferLines)
    End If
    matrixData.Close()

    If closeWin Then
      Return IsSuccessfully
    End If

    Return True
  End Function

  ''' <summary>
  ''' Writes each binary column value as its own file under pathExport\BinaryData\&lt;table&gt;, in
  ''' folders created earlier by CreateFolderWithFiles. The file columns are read from index 1
  ''' onward; index 0 is the first primary-key column in one branch and is not read in the other.
  ''' </summary>
  Private Sub ExportTableWithBinaryFiles(ByVal table As TableInfo)
    If ReadInformationFiles.ExistFilesOnTable(table) = False Then
      Exit Sub
    End If

    Dim colListPrimaryKey As String() = ReadInformationSchema.GetPrimaryKey(table.TableName)
    ' Without a primary key, a file is named by the absolute hash of its comma-joined bytes plus
    ' the column name: hash 12345 and column Photo give 12345.Photo. This is the same hash
    ' LongRunningMethodExport writes into the row line.
    If colListPrimaryKey Is Nothing OrElse colListPrimaryKey.Length = 0 Then
      Dim colListFiles As List(Of String) = ReadInformationFiles.GetColumListWithFiles(table.TableName)
      matrixDataFiles = ReadDataOfTable.GetFileOfFileStorageToDbDataReaderNotPK(colListFiles, table)
      Dim countBinaryFiles As Integer = 0
      While matrixDataFiles.Read
        Console.WriteLine($"Exporting FILES: TableName[{table.TableName}], Row[{countBinaryFiles}]")
        countBinaryFiles += 1
        For i As Integer = 0 To colListFiles.Count - 1
          ' A value that is not a byte array, such as DBNull, fails the cast and is skipped
          ' silently, so that row gets no file for the column.
          Try
            Dim valueObj As Object = matrixDataFiles.GetValue(i + 1)
            Dim value As Byte() = CType(valueObj, Byte())
            Dim valueHashcode As Int32 = Math.Abs(String.Join(",", value).GetHashCode)
            Dim fileName As String = $"{valueHashcode}.{colListFiles(i)}"
            UtilsFile.CreateFile($"{pathExport}\BinaryData\{table.TableName}\{fileName}", value)
          Catch ex As Exception
          End Try
        Next
        ' Reported once per row against maxDataForTable, the row count read before this method was
        ' called.
        Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, New Action(Of Integer, Integer)(AddressOf SetStatusExportBinaryData), countBinaryFiles, maxDataForTable)
        If closeWin Then
          Exit Sub
        End If
      End While
      matrixDataFiles.Close()
    Else
      Dim colList As List(Of String) = ReadInformationFiles.GetColumListWithFiles(table.TableName)
      ' Only the first primary-key column is requested; its value, read at index 0, prefixes each
      ' file name, so key 42 and column Photo give 42.Photo. A composite key contributes only its
      ' first part.
      matrixDataFiles = ReadDataOfTable.GetFileOfFileStorageToDbDataReader(colListPrimaryKey(0), colList, table)
      Dim countBinaryFiles As Integer = 0
      While matrixDataFiles.Read
        Console.WriteLine($"Exporting FILES: TableName[{table.TableName}], Row[{countBinaryFiles}]")
        countBinaryFiles += 1
        Dim AccessionNumber As String = matrixDataFiles.GetValue(0).ToString
        For i As Integer = 0 To colList.Count - 1
          Dim fileName As String = $"{AccessionNumber}.{colList(i)}"
          Dim valueObj As Object = matrixDataFiles.GetValue(i + 1)
          Try
            Dim value As Byte() = CType(valueObj, Byte())
            UtilsFile.CreateFile($"{pathExport}\BinaryData\{table.TableName}\{fileName}", value)
          Catch ex As Exception
          End Try
        Next
        Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, New Action(Of Integer, Integer)(AddressOf SetStatusExportBinaryData), countBinaryFiles, maxDataForTable)
        If closeWin Then
          Exit Sub
        End If
      End While
      matrixDataFiles.Close()
    End If
  End Sub

  ''' <summary>
  ''' Runs on the UI thread through Dispatcher.Invoke and reads tableName and maxDataForTable, which
  ''' the worker wrote and which stay fixed while it waits in Invoke. When
  ''' ArgumentsExtension.SkipDialaog is set, the window is brought forward on each update. Here
  ''' countAllData is the parameter, the running total, not the field.
  ''' </summary>
  Private Sub SetStatusExport(ByVal countData As Integer, ByVal countAllData As Integer)
    If ArgumentsExtension.SkipDialaog Then
      Me.Activate()
      Me.Focus()
    End If

    Progress.Report(
    New ProgressDataflowInfo(
      Nothing,
      Nothing,
      Nothing,
      $"{GlobalStrings.ExportingTable} [{tableName}] ({countData}/{maxDataForTable})",
      Nothing,
      Nothing,
      countData,
      maxDataForTable,
      -1,
      $"{GlobalStrings.ExportingTable} [{tableName}]",
      countAllData,
      -1,
      -1,
      False)
    )
  End Sub

  ''' <summary>
  ''' Shows the binary-file pass: the per-row count against the table's expected row count, with the
  ''' table name in the third and tenth slots.
  ''' </summary>
  Private Sub SetStatusExportBinaryData(ByVal countAllData As Integer, ByVal max As Integer)
    Progress.Report(
     New ProgressDataflowInfo(
      Nothing,
      Nothing,
      $"Binary Data [{tableName}]",
      Nothing,
      Nothing,
      Nothing,
      countAllData,
      max,
      -1,
      $"Table Name [{tableName}]",
      -1,
      -1,
      -1,
      False)
    )
  End Sub

#End Region

  ''' <summary>
  ''' Final UI-thread step after the temp files are gone: it logs totals, stops the timer, reports
  ''' success and shows the zip path. Any exception deletes pathExport, marks the run failed and
  ''' clears closeWinFiles so the close can go ahead.
  ''' </summary>
  Private Function LastTask() As Boolean
    Try
      If closeWin Then
        Return IsSuccessfully
      End If

      Log.Debug("Crypted: " & Arguments.Crypted.ToString())
      Log.Debug($"Total Time: {hour} : {min} : {seg}")
      Log.Debug($"Zip created: {GlobalStrings.ExportedSuccessfully}")
      Log.Debug($"Exported: {GlobalStrings.ExportedSuccessfully}")
      dt.Stop()

      Progress.Report(
      New ProgressDataflowInfo(
      Nothing,
      GlobalStrings.ExportedSuccessfully,
      Nothing,
      Nothing,
      Nothing, GlobalStrings.ExportedSuccessfully,
      -1,
      -1,
      -1,
      Nothing,
      -1,
      -1,
      -1,
      False)
    )

      ShowInformation($"{GlobalStrings.ExportedSuccessfully}{ControlChars.NewLine}{ControlChars.NewLine}Path: {pathExportZip}{ControlChars.NewLine}", Arguments.Silent)
    Catch ex As Exception
      UtilsFile.DeleteDirectory(pathExport)
      IsSuccessfully = False
      closeWinFiles = False
      Log.Error(ex)
      MessageError(LogCatchToString(ex), Arguments.Silent)
      MessageError(ex.ToString, Arguments.Silent)
    End Try
    ' Must come before Me.Close; with closeWin still False, Window_Closing would ask for
    ' confirmation.
    closeWin = True
    Me.Close()
    Return IsSuccessfully
  End Function

  ''' <summary>
  ''' Creates one BinaryData subfolder for each table that has file columns, before any table is
  ''' exported. Each created path is reported in the third slot.
  ''' </summary>
  Private Sub CreateFolderWithFiles(ByVal tableInfos As TableInfoCollection)
    Dim tablesList As List(Of String) = ReadInformationFiles.GetListTablesWithFilesOnTable(tableInfos)
    For Each folderTableName In tablesList
      UtilsFile.CreateDirectory($"{pathExport}\BinaryData\{folderTableName}")
      Progress.Report(
    New ProgressDataflowInfo(
      Nothing,
      Nothing,
      $"{pathExport}\BinaryData\{folderTableName}",
      Nothing,
      Nothing,
      Nothing,
      -1,
      -1,
      -1,
      Nothing,
      -1,
      -1,
      -1,
      False)
    )
    Next
  End Sub

#Region "Helper"

  ''' <summary>
  ''' Encrypts a single line when Arguments.Crypted is set and otherwise returns it unchanged; every
  ''' line written to the dump passes through here.
  ''' </summary>
  Private Function CryptedTextIsYes(ByVal value As String) As String
    If Arguments.Crypted Then
      Return (New EncryptData).Encrypt(value, Me.Arguments.Silent)
    End If
    Return value
  End Function

  ''' <summary>
  ''' Both branches set 100, so the starting intervals do not depend on Crypted.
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
  ''' Only ever lowers the intervals. Once residue drops below the current velocityFile, they become
  ''' 10, or 1 when fewer than 10 rows remain. Nothing raises them again until SetVelocity runs for
  ''' the next table.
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

  ''' <summary>
  ''' Sets the same maximum in the eighth and twelfth slots, for example 12 for a list of 12 files,
  ''' before a copy phase.
  ''' </summary>
  Private Sub SameMaxProgressBar(ByVal max As Int32)
    Progress.Report(
    New ProgressDataflowInfo(
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      -1,
      max,
      -1,
      Nothing,
      -1,
      max,
      -1,
      False)
    )
  End Sub

  Private Sub EnableLabelsOfProgressBar()
  End Sub
  Private Sub DisableLabelsOfProgressBar()
  End Sub
  ''' <summary>
  ''' Closing is allowed outright before the window has loaded and is always cancelled while
  ''' closeWinFiles is set. Otherwise, unless closeWin marks a finished or aborted run, the user is
  ''' asked: True cancels, and False calls CloseConsole and lets the close proceed. If asking
  ''' throws, the run is aborted: closeWin stops the worker at its next check, the timer stops and
  ''' both readers are closed.
  ''' </summary>
  Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    If IsLoaded = False Then
      Exit Sub
    End If
    If closeWinFiles Then
      e.Cancel = True
      Exit Sub
    End If

    If Not closeWin Then
      Log.Debug("Window_Closing: Press")
      Try
        If QuestionError(GlobalStrings.AreYouReallyWantToClose, GlobalStrings.Closing) Then
          e.Cancel = True
        Else
          ArgumentsExtension.CloseConsole(Arguments.Silent)
        End If
      Catch ex As Exception
        IsSuccessfully = False
        closeWin = True
        dt.Stop()
        If matrixData IsNot Nothing Then
          matrixData.Close()
        End If
        If matrixDataFiles IsNot Nothing Then
          matrixDataFiles.Close()
        End If
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Counts seconds in seg and carries into min and hour at 60, so 0 : 59 : 59 becomes 1 : 0 : 0 on
  ''' the next tick. The string goes into the fifth slot.
  ''' </summary>
  Sub DispatcherTimer_Tick(sender As Object, e As EventArgs)
    seg += 1
    If seg.Equals(60) Then
      seg = 0
      min += 1
    End If
    If min.Equals(60) Then
      min = 0
      hour += 1
    End If
    Dim time As String = $"{hour} : {min} : {seg}"
    Progress.Report(
    New ProgressDataflowInfo(
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      time,
      Nothing,
      -1,
      -1,
      -1,
      Nothing,
      -1,
      -1,
      -1,
      False)
    )
  End Sub



#End Region

#Region "Private Async"

  ''' <summary>
  ''' Starts the one-second timer and then the export, which runs synchronously on this UI thread
  ''' until its first Await.
  ''' </summary>
  Private Sub ExportProgressWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
    AddHandler dt.Tick, AddressOf DispatcherTimer_Tick
    dt.Interval = New TimeSpan(0, 0, 1)
    dt.Start()

    InitComponent(Arguments.TblNamesList, Arguments.ImpexName)
  End Sub

#End Region

#Region "Init"

  ''' <summary>
  ''' Normally runs on the UI thread because Progress captured its context; the Invoke branch covers
  ''' a call from another thread. Each report replaces the whole DataContext, so every slot of the
  ''' new ProgressDataflowInfo is what the control binds to.
  ''' </summary>
  Private Sub ProgressChanged(ByVal sender As Object, ByVal e As ProgressDataflowInfo)
    If Me.Dispatcher.CheckAccess() Then
      Me._ProgressInfo = e
      Me.ExpProgressControl.DataContext = Me._ProgressInfo
    Else
      Me.Dispatcher.Invoke(
      Sub()
        Me._ProgressInfo = e
        Me.ExpProgressControl.DataContext = Me._ProgressInfo
      End Sub)

    End If
  End Sub

  ''' <summary>
  ''' Async Sub not awaited by Loaded, so logging, folder creation and row counting run on the UI
  ''' thread before the first Await. The phases run strictly in order. The Catch rethrows, which in
  ''' an Async Sub is raised on the dispatcher after Finally has committed or rolled back.
  ''' Mouse.OverrideCursor is reset only when no exception escapes.
  ''' </summary>
  Public Async Sub InitComponent(ByVal tableList As TableInfoCollection, ByVal path As String)
    Me.Title = $"{GlobalStrings.Export} [{Arguments.DbName}]"
    Mouse.OverrideCursor = Cursors.Wait
    Dim tables As String = Utils.ConvertListToString(Utils.ConvertTableInfoToListString(tableList), ", ")

    Log.Info("Execute migration of database")
    Log.Info(ArgumentsExtension.Print(Arguments))
    Log.Info("Export")
    Log.Info($"Table List: {tables}")
    Log.Info($"Path Export: {path}")

    ProcessWorking.SetProcessWorkingSetSize(ProcessWorking.GetCurrentProcess(), -1, -1)


    Try
      ' An empty list shows an error and throws, so the Catch and a rollback in Finally follow
      ' before any table is exported.
      If tableList.Count = 0 Then
        ShowError(GlobalStrings.InsertATableToStartTheExport, Arguments.Silent)
        Throw New InvalidOperationException(GlobalStrings.InsertATableToStartTheExport)
      End If

      pathExportZip = path
      pathExport = Arguments.TempDir

      '# Create Folder with files
      CreateFolderWithFiles(tableList)

      Dim countTables As Integer = tableList.Count
      ' The total over all tables becomes the overall bar's maximum (twelfth slot), which countAll
      ' approaches as rows are exported.
      Dim counAlltData As Int32 = ReadInformationSchema.GetCountRowOfMultipleTables(tableList)
      Progress.Report(
      New ProgressDataflowInfo(
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      $"DataBase [{Arguments.DbName}]",
      -1,
      -1,
      -1,
      Nothing,
      -1,
      counAlltData,
      -1,
      False)
    )
      Log.Debug("Starting: AsyncTask Export")
      IsSuccessfully = Await ExportDatabaseAsync(tableList)
      ' An abort during export skips copying, zipping, deleting and LastTask. Exit Try still runs
      ' Finally, so the flag returned by the export decides between commit and rollback.
      If closeWin Then
        Exit Try
      End If

      '# Files
      '# Check if there are folders
      Await FilesAndDirectoryCopyAsync()

      '# Zip Files
      Await AsyncZip()

      '# Delete Temp Files
      Await AsyncDeleteTempFiles(Arguments.TempDir)

      ' LastTask closes the window itself and returns the final flag.
      IsSuccessfully = LastTask()
    Catch ex As Exception
      Log.Error(ex)
      IsSuccessfully = False
      MessageError(LogCatchToString(ex), Arguments.Silent)
      ShowError($"[{GlobalStrings.Export}]{ControlChars.NewLine}{ex.Message}", Arguments.Silent)
      Throw New InvalidOperationException($"[{GlobalStrings.Export}]{ControlChars.NewLine}{ex.Message}")
    Finally
      If IsSuccessfully Then
        SingletonPattern.GetInstance.Commit()
      Else
        SingletonPattern.GetInstance.Rollback()
        SingletonPattern.RebootInstance()
      End If

    End Try
    Mouse.OverrideCursor = Nothing
  End Sub

#End Region

#Region "FilesAndDirectoryCopyAsync"
  '# Files
  '# Check if there are folders

  Private Async Function FilesAndDirectoryCopyAsync() As Task
    ' For each of ZipDir, BabDir and RptDir, an explicit file list wins over the directory. The
    ' listed files go into the matching subfolder of pathExport; otherwise the whole directory is
    ' copied, and with neither nothing is copied. For a directory, the bar maximum counts only its
    ' top-level files.
    If Arguments.ZipFileList IsNot Nothing AndAlso Arguments.ZipFileList.Count > 0 Then
      SameMaxProgressBar(Arguments.ZipFileList.Count)
      Await AsyncCopyFile(Arguments.ZipFileList, $"{pathExport}\ZipDir", Arguments.ZipDir)
    ElseIf Not String.IsNullOrEmpty(Arguments.ZipDir) Then
      SameMaxProgressBar(IO.Directory.GetFiles(Arguments.ZipDir).Count)
      Await AsyncCopyDirectory(Arguments.ZipDir, $"{pathExport}\ZipDir")
    End If

    If Arguments.BabFileList IsNot Nothing AndAlso Arguments.BabFileList.Count > 0 Then
      SameMaxProgressBar(Arguments.BabFileList.Count)
      Await AsyncCopyFile(Arguments.BabFileList, $"{pathExport}\BabDir", Arguments.BabDir)
    ElseIf Not String.IsNullOrEmpty(Arguments.BabDir) Then
      SameMaxProgressBar(IO.Directory.GetFiles(Arguments.BabDir).Count)
      Await AsyncCopyDirectory(Arguments.BabDir, $"{pathExport}\BabDir")
    End If

    If Arguments.RptFileList IsNot Nothing AndAlso Arguments.RptFileList.Count > 0 Then
      SameMaxProgressBar(Arguments.RptFileList.Count)
      Await AsyncCopyFile(Arguments.RptFileList, $"{pathExport}\RptDir", Arguments.RptDir)
    ElseIf Not String.IsNullOrEmpty(Arguments.RptDir) Then
      SameMaxProgressBar(IO.Directory.GetFiles(Arguments.RptDir).Count)
      Await AsyncCopyDirectory(Arguments.RptDir, $"{pathExport}\RptDir")
    End If

  End Function

  ''' <summary>
  ''' closeWinFiles blocks closing for the whole copy; the last slot is True while copying and is
  ''' reset to False afterwards.
  ''' </summary>
  Private Async Function AsyncCopyDirectory(ByVal sourceDirectoryName As String, ByVal destinationDirectoryName As String) As Task(Of Boolean)
    Console.WriteLine("Copying Directories")
    closeWinFiles = True
    DisableLabelsOfProgressBar()
    Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, True))

    Dim returnValue As Boolean = Await LongRunningMethodAsyncCopyDirectory(sourceDirectoryName, destinationDirectoryName)
    closeWinFiles = False
    Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, False))

    Return returnValue
  End Function

#End Region

#Region "AsyncCopyFile"
  '# Execute
  Private Async Function AsyncCopyFile(ByVal dirListFiles As List(Of String), ByVal destinationPath As String, ByVal rootSourcePath As String) As Task(Of Boolean)
    Console.WriteLine("Copying files")
    ' closeWinFiles blocks closing while the files are copied on a worker thread.
    closeWinFiles = True
    EnableLabelsOfProgressBar()
    Dim returnValue As Boolean = Await LongRunningMethodAsyncCopyFile(dirListFiles, destinationPath, rootSourcePath)
    DisableLabelsOfProgressBar()
    closeWinFiles = False
    Return returnValue
  End Function
#End Region

#Region "Async: Zip"

  ''' <summary>
  ''' Closing is blocked and the last slot is True while the zip is built on a worker thread; both
  ''' are reset afterwards.
  ''' </summary>
  Private Async Function AsyncZip() As Task(Of Boolean)
    Console.WriteLine("Compressing files")
    DisableLabelsOfProgressBar()
    closeWinFiles = True
    Progress.Report(
    New ProgressDataflowInfo(
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      -1,
      -1,
      -1,
      Nothing,
      -1,
      -1,
      -1,
      True)
    )

    Dim returnValue As Boolean = Await LongRunningMethodAsyncZip()

    Progress.Report(
     New ProgressDataflowInfo(
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      -1,
      -1,
      -1,
      Nothing,
      -1,
      -1,
      -1,
      False)
    )

    EnableLabelsOfProgressBar()
    closeWinFiles = False
    Return returnValue
  End Function

#End Region

#Region "AsyncDeleteTempFiles"

  ''' <summary>
  ''' Blocks closing and sets the last slot while the temp directory is deleted; closeWinFiles is
  ''' cleared before the final report.
  ''' </summary>
  Private Async Function AsyncDeleteTempFiles(ByVal dir As String) As Task(Of Boolean)
    Console.WriteLine("Delete Temp Files")
    DisableLabelsOfProgressBar()
    closeWinFiles = True
    Progress.Report(
    New ProgressDataflowInfo(
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      -1,
      -1,
      -1,
      Nothing,
      -1,
      -1,
      -1,
      True)
    )

    Dim returnValue As Boolean = Await LongRunningMethodAsyncDeleteTempFiles(dir)
    closeWinFiles = False
    Progress.Report(
    New ProgressDataflowInfo(
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      -1,
      -1,
      -1,
      Nothing,
      -1,
      -1,
      -1,
      False)
    )
    Return returnValue
  End Function

#End Region

#Region "Async Task Export"

  ''' <summary>
  ''' Writes the dump header and then exports the tables one at a time, each awaited before the next
  ''' starts. The shared per-table fields are therefore never used by two tables at once, and
  ''' IsSuccessfully ends up as the last table's result.
  ''' </summary>
  Private Async Function ExportDatabaseAsync(ByVal selectedItems As TableInfoCollection) As Task(Of Boolean)
    If closeWin Then
      Return IsSuccessfully
    End If

    Dim countTables As Int32 = 0
    ' These two header lines come before all tables; they are the "+ 2" in the line total below.
    SaveFiles.AddTextToFileDMP(pathExport, CryptedTextIsYes("# Uncompilierte Datei"))
    SaveFiles.AddTextToFileDMP(pathExport, CryptedTextIsYes(New ReadDatabaseName().ConvertDatabaseNameToMigrationFormat(Arguments.DumpHeader, Arguments)))

    For Each table As TableInfo In selectedItems
      countTables += 1
      Progress.Report(
      New ProgressDataflowInfo(
      $"{GlobalStrings.ExportingTable} [{table.TableName}] - {GlobalStrings.FoundTables} ({countTables}/{selectedItems.Count})",
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      Nothing,
      -1,
      -1,
      -1,
      Nothing,
      -1,
      -1,
      -1,
      False)
      )

      IsSuccessfully = Await LongRunningMethodAsyncExport(table)
      Log.Debug("Exported table: " & table.TableName)
    Next
    Log.Debug("Finish: AsyncTask Export")

    ' Expected dump line count: one per data row, three header lines per table and the two file
    ' header lines. Two tables of 10 and 5 rows give 15 + 6 + 2 = 23.
    Dim countLines As Int32 = countAllData + Arguments.TblNamesList.Count * 3 + 2
    SaveFiles.SaveFileSTA(pathExport, countLines)

    ' The table list is also saved as a pipe-separated text file in the working directory, which
    ' is zipped later.
    Dim pathTableName As String = $"{pathExport}\table_names.txt"
    Arguments.TblNamesList.SaveAsTxt(pathTableName, "|"c)

    Return IsSuccessfully
  End Function

#End Region

End Class
