Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO
Imports Ixtelix.Data.Info

''' <summary>
''' View model for the import progress window. Start launches a timer and InitComponent, which
''' extracts or reuses the dump directory and filters it when needed. It then runs one of three
''' line-by-line loaders on a thread-pool task, and afterwards copies extra directories, deletes
''' temp files, and commits or rolls back. Background loops and the UI share fields such as
''' CloseWin, tableName, countTable and velocity, and the loops poll CloseWin as a stop flag. Every
''' status change goes through the Progress object, whose handler stores the report in ProgressInfo
''' and raises PropertyChanged.
''' </summary>
Public Class NewImportProgressViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Name of the table whose T line was read last. SetStatusImport and the primary key message
    ''' read it, so each loader sets it before calling them.
    ''' </summary>
    Private tableName As String
    ''' <summary>
    ''' Number of T lines processed across the whole import; it is shown in the status text.
    ''' </summary>
    Private countTable As Integer = 0
    ''' <summary>
    ''' Directory holding the extracted dump files, including data_dmp.txt and BinaryData. It is
    ''' either the path returned by AsyncUnZip or Arguments.TempDir.
    ''' </summary>
    Private pathDirectoryImport As String
    ''' <summary>
    ''' Expected number of dump lines, read from the STA file and replaced by the filtered line
    ''' count when a filter runs. It is the progress total and the base for the residue passed to
    ''' RegulateSpeed.
    ''' </summary>
    Private dataSta As Integer
    ''' <summary>
    ''' Elapsed-time counters, advanced once per second by DispatcherTimer_Tick.
    ''' </summary>
    Private hour As Integer = 0
    Private min As Integer = 0
    Private seg As Double = 0
    ''' <summary>
    ''' A DispatcherTimer ticks on the dispatcher of the thread that created it. It is stopped by
    ''' LastTask, by ExistPrimaryKeyError and when TryClose fails.
    ''' </summary>
    Private ReadOnly _timer As New System.Windows.Threading.DispatcherTimer()
    ''' <summary>
    ''' Line interval at which the Create and Adding loaders flush buffered SQL and report status.
    ''' SetVelocity sets it to 10 or 50, and after that RegulateSpeed only lowers it. It must be
    ''' non-zero before those loaders run, because it is used as a Mod divisor.
    ''' </summary>
    Private velocity As Integer = 0
    ''' <summary>
    ''' Stop flag, set when the import ends, when a table lacks a primary key, or when asking to
    ''' close throws. The loaders check it between lines and return early.
    ''' </summary>
    Private _closeWin As Boolean = False
    ''' <summary>
    ''' Becomes True once LongRunningMethodFilter has written the filtered dump. It is passed to
    ''' every later ReadFileDataDmpToStreamReader and VerifyIsCrypted call.
    ''' </summary>
    Private filter As Boolean = False
    ''' <summary>
    ''' True while an unzip, filter, copy or delete step is running; during that time TryClose
    ''' returns True without asking.
    ''' </summary>
    Private _closeWinFiles As Boolean = False
    Private _Progress As Progress(Of ProgressDataflowInfo)
    Private _ProgressInfo As ProgressDataflowInfo
    Private _title As String
    ''' <summary>
    ''' Overall outcome of the import. The Finally in InitComponent commits when it is True and
    ''' rolls back when it is False.
    ''' </summary>
    Friend Property IsSuccessfully As Boolean
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Progress(Of T) captures the current SynchronizationContext at construction. When one exists,
    ''' reports sent from background tasks reach ProgressChanged on the constructing thread.
    ''' </summary>
    Public Sub New(args As Arguments)
        Me.Arguments = args
        _Progress = New Progress(Of ProgressDataflowInfo)
        AddHandler _Progress.ProgressChanged, AddressOf ProgressChanged
        ' Queues an empty initial state. Report posts asynchronously, so _ProgressInfo stays
        ' Nothing until the handler has run.
        InitProgressInfo()
    End Sub

    Public Property CloseWinFiles As Boolean
        Get
            Return _closeWinFiles
        End Get
        Set(value As Boolean)
            ' PropertyChanged is raised only on an actual change, so bindings are not refreshed
            ' for repeated values.
            If (_closeWinFiles <> value) Then
                _closeWinFiles = value
                OnPropertyChanged(NameOf(CloseWinFiles))
            End If
        End Set
    End Property

    Public ReadOnly Property Timer As System.Windows.Threading.DispatcherTimer
        Get
            Return _timer
        End Get
    End Property

    Public Property CloseWin As Boolean
        Get
            Return _closeWin
        End Get
        Set(value As Boolean)
            If (_closeWin <> value) Then
                _closeWin = value
                OnPropertyChanged(NameOf(CloseWin))
            End If
        End Set
    End Property

    ''' <summary> Titulo de la ventana </summary>
    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            If _title = value Then Exit Property
            _title = value
            OnPropertyChanged(NameOf(Title))
        End Set
    End Property

    ''' <summary> Informacion sobre el progreso de la tarea </summary>
    Public Property ProgressInfo As ProgressDataflowInfo
        Get
            ' Reading the property before any report has been stored queues the empty initial
            ' report again. The getter still returns the current value, which may be Nothing.
            Call InitProgressInfo()
            Return _ProgressInfo
        End Get
        Set(value As ProgressDataflowInfo)
            ' The shared Object.Equals counts the same reference, or ProgressDataflowInfo's own
            ' Equals if it overrides it, as equal; an unchanged value raises no event.
            If Equals(_ProgressInfo, value) Then Exit Property
            _ProgressInfo = value
            OnPropertyChanged(NameOf(ProgressInfo))
        End Set
    End Property

    ''' <summary> Arguments Class </summary>
    Public Property Arguments As Arguments

    ''' <summary> Interfaz Progress (TAP) </summary>
    Protected ReadOnly Property Progress As IProgress(Of ProgressDataflowInfo)
        Get
            Return _Progress
        End Get
    End Property

    ''' <summary> Iniciar la informacion progress </summary>
    Private Sub InitProgressInfo()
        ' Runs only when nothing has been stored yet. The report puts 0 in the eleventh position
        ' and 1 in the twelfth, the positions that later reports fill with the current count and
        ' the total.
        If _ProgressInfo Is Nothing Then
            Call Progress.Report(New ProgressDataflowInfo(Nothing,
                                                          Nothing,
                                                          Nothing,
                                                          Nothing,
                                                          Nothing,
                                                          Nothing,
                                                          -1,
                                                          -1,
                                                          -1,
                                                          Nothing,
                                                          0,
                                                          1,
                                                          0,
                                                          False))


        End If
    End Sub

    ''' <summary> Eliminar informacion progress </summary>
    Private Sub ResetProgressInfo()
        ' Reporting Nothing makes ProgressChanged set ProgressInfo to Nothing.
        Call Progress.Report(Nothing)
    End Sub

#Region "UnZip Asyn"
    Private Function LongRunningMethodAsyncUnZip(pathDirectory As String) As Task(Of String)
        ' Extraction runs on the thread pool so the dispatcher stays free for timer ticks and
        ' progress updates. The task's result is the directory returned by OpenFileZip.
        Return Task.Run(Function() LongRunningMethodUnZip(pathDirectory))
    End Function

    Private Function LongRunningMethodUnZip(pathDirectory As String) As String
        Call SetStatusUnZip(pathDirectory)
        ' Extracts into Arguments.TempDir; the returned path becomes pathDirectoryImport.
        Return FileImport.OpenFileZip(pathDirectory, Arguments.TempDir)
    End Function

    Private Sub SetStatusUnZip(pathDirectory As String)
        ' The final True flag is set in every unzip, copy and delete status, and the Async
        ' wrappers report False once the step ends.
        Call Progress.Report(New ProgressDataflowInfo($"{GlobalStrings.UnZip}", Nothing, Nothing, $"[{pathDirectory}]", Nothing, GlobalStrings.UnZip, -1, -1, -1, Nothing, -1, -1, -1, True))
    End Sub
#End Region

#Region "CopyDirectory Asyn"
    Private Function LongRunningMethodAsyncCopyDirectory(sourceDirectoryName As String, destinationDirectoryName As String) As Task(Of Boolean)
        Return Task.Run(Function() LongRunningMethodCopyDirectory(sourceDirectoryName, destinationDirectoryName))
    End Function

    Private Function LongRunningMethodCopyDirectory(sourceDirectoryName As String, destinationDirectoryName As String) As Boolean
        Dim countFiles = 0

        'Calcular y informar progress del proceso
        Call SetStatusCopyDirectory(countFiles, sourceDirectoryName)
        ' Returns True whenever CopyDirectories does not throw. An exception propagates through
        ' the awaited task to the Catch in InitComponent.
        Call UtilsFile.CopyDirectories(sourceDirectoryName, destinationDirectoryName, True)
        Return True
    End Function

    Private Sub SetStatusCopyDirectory(countFiles As Integer, fileName As String)
        Call Progress.Report(New ProgressDataflowInfo(GlobalStrings.CopyingDirectories, Nothing, Nothing, $"{fileName}", Nothing, GlobalStrings.CopyingDirectories, -1, -1, -1, Nothing, -1, -1, -1, True))
    End Sub
#End Region

#Region "Filter Asyn"
    Private Function LongRunningMethodAsyncFilter(tableList As List(Of String)) As Task(Of Boolean)
        Return Task.Run(Function() LongRunningMethodFilter(tableList))
    End Function

    ''' <summary>
    ''' Writes a reduced dump containing only the selected tables. A T line switches key on or off,
    ''' and F, X and V lines are kept while key is on; O lines and unselected tables are dropped.
    ''' Kept lines are re-encrypted when Arguments.Crypted, so the filtered file has the same form
    ''' as the original.
    ''' </summary>
    Private Function LongRunningMethodFilter(tableList As List(Of String)) As Boolean
        Dim filterLines As New List(Of String)
        Dim key As Boolean = False
        Dim count As Integer = 0
        ' On this first call filter is still False, so the unfiltered dump is read.
        Using dataStream = ReadFiles.ReadFileDataDmpToStreamReader(pathDirectoryImport, filter)

        While dataStream.Peek <> -1
            Dim data = dataStream.ReadLine()
            data = DecryptedTextIsYes(data)
            ' Blank lines are skipped before data.First is called, since First throws on an empty
            ' string.
            If String.IsNullOrEmpty(data) Then Continue While

            If data.First.Equals("T"c) Then
                Dim list = Utils.ConvertStringToArray(data)
                ' Drops the leading record id, so GetTableName receives the same list shape that
                ' the import loaders pass it.
                list.RemoveAt(0)

                'LLEGO A LA TABLA SELECIONADA
                Dim tabName = DataDumpFile.GetTableName(list)

                If tableList.Contains(tabName) Then
                    filterLines.Add(CryptedTextIsYes(data))
                    count += 1
                    ' count is the number of selected tables found so far and is reported against
                    ' tableList.Count.
                    Call SetStatusFilter($"{tabName}", count, tableList.Count)
                    key = True
                Else
                    key = False
                End If
            End If

            ' Example: with lines T for table A, F, X, V, V, then T for table B, F, X, V and only
            ' A selected, the first five lines are kept and the last four dropped.
            If data.First.Equals("F"c) And key = True Then filterLines.Add(CryptedTextIsYes(data))
            If data.First.Equals("X"c) And key = True Then filterLines.Add(CryptedTextIsYes(data))
            If data.First.Equals("V"c) And key = True Then filterLines.Add(CryptedTextIsYes(data))
        End While
        dataStream.Close()
        End Using

        'grabo el filtro en el archivo dmp
        Call SaveFiles.AddTextToFileDMPFilter(pathDirectoryImport, filterLines)
        ' The STA file receives the kept line count. The same count is assigned to dataSta, so the
        ' progress total and the RegulateSpeed residue match the filtered file.
        Call SaveFiles.SaveFileSTAFilter(pathDirectoryImport, filterLines.Count)

        'seteo la cant de registros del archivo STA filtrado
        dataSta = filterLines.Count

        'indico que se aplico el filtro
        filter = True
        Return True
    End Function

    Private Sub SetStatusFilter(tableName As String, count As Integer, total As Integer)
        Call Progress.Report(New ProgressDataflowInfo(GlobalStrings.ApplyingFilter, Nothing, Nothing, tableName, Nothing, GlobalStrings.ApplyingFilter, -1, -1, -1, Nothing, count, -1, -1, False))
    End Sub
#End Region

#Region "Delete Asyn"
    Private Function LongRunningMethodAsyncDeleteTempFiles(dir As String) As Task(Of Boolean)
        Return Task.Run(Function() LongRunningMethodDeleteTempFiles(dir))
    End Function

    ''' <summary>
    ''' Removes the temp directory. InitComponent calls this only after a successful import and file
    ''' copy.
    ''' </summary>
    Private Function LongRunningMethodDeleteTempFiles(dir As String) As Boolean
        Call SetStatusDeleteTempFiles(dir)
        Call UtilsFile.DeleteDirectoryForce(dir, False)
        Return True
    End Function

    Private Sub SetStatusDeleteTempFiles(dir As String)
        Call Progress.Report(New ProgressDataflowInfo(GlobalStrings.DeletingTemporaryFiles, Nothing, Nothing, $"{dir}", Nothing, GlobalStrings.DeletingTemporaryFiles, -1, -1, -1, Nothing, -1, -1, -1, True))
    End Sub
#End Region

#Region "IMPORT - Overwriting"
    ''' <summary>
    ''' ConnType.Manual selects the SqlBulkCopy loader; any other connection type uses parameterised
    ''' ODBC INSERT statements.
    ''' </summary>
    Private Function LongRunningMethodAsyncImportOverwriting(tableInfos As TableInfoCollection) As Task(Of Boolean)
        Dim result As Task(Of Boolean)

        If Arguments.Conn = ConnType.Manual Then
            result = Task.Run(Function() BulkImportOverwriting(tableInfos))
        Else
            result = Task.Run(Function() OdbcImportOverwriting(tableInfos))
        End If

        Return result
    End Function

    ''' <summary>
    ''' ODBC overwrite loader that walks the dump line by line. It builds one multi-row
    ''' parameterised INSERT per table and executes it every 100 rows, at each table change and at
    ''' the end of the file. Oracle executes each row on its own, and rows with binary data go
    ''' through InsertBinaryFiles instead of the batch.
    ''' </summary>
    Private Function OdbcImportOverwriting(tableInfos As TableInfoCollection) As Boolean
        ' When a stop was already requested, returns the stored outcome without touching the
        ' database.
        If CloseWin Then Return IsSuccessfully

        Dim singleton = SingletonPattern.GetInstance()
        Dim dbAppType = singleton.DBInfo.DBAppType

        'Delete data from all imported tables only report server
        If Arguments.LoadType = LoadType.Overwrite AndAlso
            Arguments.Flavour = FlavourType.ReportServer Then

            ' For ReportServer, every listed table is emptied before any row is read. Other
            ' flavours delete each table when its T line arrives.
            For Each importedTable As TableInfo In tableInfos
                Call ReadInformationSchema.DeleteDataFromTable(singleton.DBInfo, importedTable, Arguments.Flavour, Utils.Log)
            Next
        End If

        Using dataFile = ReadFiles.ReadFileDataDmpToStreamReader(pathDirectoryImport, filter)
            Dim count = 0
            Dim importData As ImportData = Nothing

            'Commando sql y parametros de actualizacion de datos
            Using cmd As OdbcCommand = singleton.CreateCommand("")
                Dim countRowsOfInsertCommand = 0
                Dim types As New List(Of OdbcType)
                Dim strInsValues As String = ""
                Dim headerOfInsertStatement = ""

                'Leer archivo DMP
                While dataFile.Peek <> -1

                    'Calcular y informar progress del proceso
                    count += 1
                    RegulateSpeed(dataSta - count)
                    Call SetStatusImport(count)

                    Dim line As String = dataFile.ReadLine
                    line = DecryptedTextIsYes(line)

                    'Verificar si la linea no esta vacia
                    If Not String.IsNullOrEmpty(line) Then

                        ' Removes the trailing separator so the split does not yield an empty last
                        ' element.
                        line = Utils.RemoveLastCharIfSeparator(line)
                        Dim data As List(Of String) = Utils.ConvertStringToArray(line)

                        'Obtener el id del elemento en la primera posicion
                        Dim id As String = data.Item(0)
                        ' data now holds only the payload; lines with an id but no payload are
                        ' skipped below.
                        data.RemoveAt(0)

                        'Procesar la linea
                        If data.Count <> 0 Then
                            Select Case id
                                Case "O"
                                    'Nothing
                                Case "T"
                                    'Verifica si es la primera tabla y carga los parametros. Las siguentes ejecuta los insert restante de la tabla
                                    If dbAppType <> DBAppType.Oracle Then
                                        ' Flushes rows buffered for the previous table before
                                        ' switching tables. Oracle executes each row immediately,
                                        ' so it never has buffered rows to flush.
                                        If countRowsOfInsertCommand <> 0 Then
                                            ExecuteInsertCommand(cmd, "")
                                            countRowsOfInsertCommand = 0
                                        End If
                                    End If

                                    ' SQL Server allows IDENTITY_INSERT ON for only one table at a
                                    ' time per session. The previous table's setting is therefore
                                    ' turned off before the next table turns it on.
                                    If importData IsNot Nothing AndAlso importData.HasIdentity Then
                                        Call ReadInformationSchema.SetIdentityInsertOff(importData.TableName)
                                    End If
                                    tableName = DataDumpFile.GetTableName(data)
                                    Call RegisterLog(tableName)
                                    ' Throws when the table is missing from the target database,
                                    ' which aborts the whole import.
                                    Call ExistTable(tableName)
                                    Call ExistPrimaryKeyError(tableName)
                                    ' ExistPrimaryKeyError sets CloseWin when the table has no
                                    ' primary key; the loader then stops and returns False.
                                    If CloseWin Then
                                        dataFile.Close()
                                        Return False
                                    End If
                                    countTable += 1
                                    Dim tableInfo = tableInfos.Find(tableName)
                                    importData = New ImportData(tableInfo, dbAppType)

                                    Call SetStatusImport(count)

                                    If importData.HasIdentity Then Call ReadInformationSchema.SetIdentityInsertOn(importData.TableName)

                                    ' For Overwrite with a non-ReportServer flavour, this table is
                                    ' emptied just before its rows are inserted.
                                    If Arguments.LoadType = LoadType.Overwrite AndAlso Arguments.Flavour <> FlavourType.ReportServer Then
                                        Console.WriteLine($"DELETE FROM [{tableName}];")
                                        Call ReadInformationSchema.DeleteDataFromTable(singleton.DBInfo, tableInfo, Arguments.Flavour, Utils.Log)
                                    End If
                                Case "F"
                                    'Si estoy ante el primer registro, cargo los nombres de las columnas
                                    importData.UpdateColumns(data)
                                Case "X"
                                    'Si estoy ante el segundo registro cargo los tipos de datos
                                    importData.UpdateTypes(data)
                                    importData.UpdateTargetInfos(singleton.DBInfo)

                                    'Actualizo para el siguente insert de la misma tabla
                                    headerOfInsertStatement = singleton.CreateInsertHeader(importData)
                                    ' The header and the parameter types depend on which columns
                                    ' UpdateTargetInfos found in the database, so both are rebuilt
                                    ' for each table at its X line.
                                    cmd.CommandText = headerOfInsertStatement

                                    types = singleton.GetParameterTypes(importData, dbAppType)
                                    strInsValues = "("
                                    ' Builds the placeholder group for one row. With two of three
                                    ' columns present in the database, '(' becomes '(?,?,', then
                                    ' '(?,?', and finally '(?,?),'.
                                    For i = 0 To importData.Count - 1
                                        If importData.Item(i).IsExistsInDB Then
                                            strInsValues += "?,"
                                        End If
                                    Next
                                    strInsValues = Utils.RemoveLastChar(strInsValues)
                                    strInsValues += "),"

                                    ' Records this table's columns that are absent from the target
                                    ' database in the not-imported-columns file.
                                    Call AddTableWithSkippableColumnsToFile(importData)
                                Case "V"
                                    'Resto de las lineas
                                    importData.UpdateValues(data)
                                    Call AddValuesOfSkippableColumnsToFile(importData)
                                    ' Binary rows are written immediately by InsertBinaryFiles and
                                    ' do not count towards the batch.
                                    If importData.HasBinaryData Then
                                        Console.WriteLine($"Importing FILES: TableName[{importData.TableName}], Insert BinaryFiles")
                                        singleton.InsertBinaryFiles(importData, pathDirectoryImport, dbAppType)
                                    Else
                                        ' A V line that arrives before any X line leaves the
                                        ' command text empty; this throws instead of running an
                                        ' INSERT without a header.
                                        If String.IsNullOrWhiteSpace(cmd.CommandText) Then Throw New ArgumentNullException("The sql command can not be empty.")
                                        ' Appends one placeholder group. AddAndAssingParameters
                                        ' receives the row index, so every buffered row's
                                        ' parameters end up on the same command.
                                        cmd.CommandText += strInsValues
                                        singleton.AddAndAssingParameters(cmd, countRowsOfInsertCommand, types, importData)
                                        countRowsOfInsertCommand += 1

                                        If dbAppType = DBAppType.Oracle Then
                                            'Execute the single insert command, because oracle doesn't have multiple values pro insert statement.
                                            ExecuteInsertCommand(cmd, headerOfInsertStatement)
                                        End If
                                    End If
                                Case Else
                                    Call Utils.ShowError($"Unknown: {line}", Arguments.Silent)
                                    Throw New InvalidOperationException($"Unknown: {line}")
                            End Select
                        End If

                        'SQL Server 2008 				10 o superior (100)
                        If dbAppType <> DBAppType.Oracle AndAlso countRowsOfInsertCommand <> 0 AndAlso countRowsOfInsertCommand Mod 100 = 0 Then
                            ' Flushes every 100 buffered rows. The counter rises only on
                            ' non-binary V lines, so for example the 100th such row executes the
                            ' batch and restores the header for the next one.
                            ExecuteInsertCommand(cmd, headerOfInsertStatement)
                            countRowsOfInsertCommand = 0
                        End If
                    End If

                    ' Checked after every line so a close request stops the loader promptly; the
                    ' Using blocks still dispose the command and the reader.
                    If CloseWin Then
                        Return IsSuccessfully
                    End If
                End While
                ' Executes the rows left over from the last table, then turns off that table's
                ' identity insert.
                If dbAppType <> DBAppType.Oracle AndAlso countRowsOfInsertCommand > 0 Then
                    ExecuteInsertCommand(cmd, "")
                    countRowsOfInsertCommand = 0
                End If
                If importData IsNot Nothing AndAlso importData.HasIdentity Then Call ReadInformationSchema.SetIdentityInsertOff(importData.TableName)
            End Using

            dataFile.Close()
        End Using

        ' Returns the stored outcome when a stop was requested during the run, and True otherwise.
        If CloseWin Then
            Return IsSuccessfully
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Bulk overwrite loader for ConnType.Manual. Rows go into a DataTable whose columns are
    ''' rebuilt at each table's X line. The buffer is sent with SqlBulkCopy every 4000 rows, at each
    ''' table change and at the end of the file, and AddValues reads binary columns from files under
    ''' BinaryData.
    ''' </summary>
    Private Function BulkImportOverwriting(tableInfos As TableInfoCollection) As Boolean
        If CloseWin Then Return IsSuccessfully

        Dim singleton = SingletonPattern.GetInstance()
        Dim dbAppType = singleton.DBInfo.DBAppType

        'Delete data from all imported tables only report server
        If Arguments.LoadType = LoadType.Overwrite AndAlso Arguments.Flavour = FlavourType.ReportServer Then
            For Each importedTable In tableInfos
                Call ReadInformationSchema.DeleteDataFromTable(singleton.DBInfo, importedTable, Arguments.Flavour, Utils.Log)
            Next
        End If

        Using dataFile = ReadFiles.ReadFileDataDmpToStreamReader(pathDirectoryImport, filter)
            Dim count As Integer = 0
            Dim importData As ImportData = Nothing
            ' One DataTable is reused for every table; its name, columns and rows are reset as
            ' tables change.
            Dim impTable As New DataTable

            'Leer archivo DMP
            While dataFile.Peek <> -1
                'Calcular y informar progress del proceso
                count += 1
                Call RegulateSpeed(dataSta - count)

                Dim line = dataFile.ReadLine
                line = DecryptedTextIsYes(line)

                'Verificar si la linea no esta vacia
                If Not String.IsNullOrWhiteSpace(line) Then
                    line = Utils.RemoveLastCharIfSeparator(line)
                    Dim data = Utils.ConvertStringToArray(line)

                    'Obtener el id del elemento en la primera posicion
                    Dim id = data.Item(0)
                    data.RemoveAt(0)

                    'Procesar la linea
                    If data.Count <> 0 Then
                        Select Case id
                            Case "O"
                                'Nothing
                            Case "T"
                                ' The buffered rows belong to the previous table, so they must be
                                ' written before TableName and Columns are changed below.
                                If impTable.Rows.Count <> 0 Then
                                    Call ExecuteBulkCopy(impTable)
                                    Call impTable.Rows.Clear()
                                End If
                                If importData IsNot Nothing AndAlso importData.HasIdentity Then Call ReadInformationSchema.SetIdentityInsertOff(importData.TableName)
                                tableName = DataDumpFile.GetTableName(data)
                                Call RegisterLog(tableName)
                                Call ExistTable(tableName)
                                Call ExistPrimaryKeyError(tableName)
                                If CloseWin Then
                                    dataFile.Close()
                                    Return False
                                End If
                                countTable += 1
                                Dim tableInfo = tableInfos.Find(tableName)
                                importData = New ImportData(tableInfo, dbAppType)
                                ' The bulk copy destination comes from the TableInfo found for
                                ' this T line.
                                impTable.TableName = tableInfo.TableName
                                impTable.Columns.Clear()

                                Call SetStatusImport(count)
                                If importData.HasIdentity Then Call ReadInformationSchema.SetIdentityInsertOn(importData.TableName)

                                If Arguments.LoadType = LoadType.Overwrite AndAlso Arguments.Flavour <> FlavourType.ReportServer Then
                                    Console.WriteLine($"DELETE FROM [{tableName}];")
                                    Call ReadInformationSchema.DeleteDataFromTable(singleton.DBInfo, tableInfo, Arguments.Flavour, Utils.Log)
                                End If
                            Case "F"
                                'Si estoy ante el primer registro, cargo los nombres de las columnas
                                importData.UpdateColumns(data)
                            Case "X"
                                'Si estoy ante el segundo registro cargo los tipos de datos
                                importData.UpdateTypes(data)
                                importData.UpdateTargetInfos(singleton.DBInfo)
                                ' Creates one column for each source column present in the
                                ' database, using the same names that AddValues writes to.
                                CreateColumns(impTable, importData, dbAppType)
                                Call AddTableWithSkippableColumnsToFile(importData)
                            Case "V"
                                'Resto de las lineas
                                importData.UpdateValues(data)
                                Call AddValuesOfSkippableColumnsToFile(importData)
                                ' AddValues fills the new row, including any binary columns loaded
                                ' from files, before the row is added; the console line is only a
                                ' message.
                                Dim rows = impTable.NewRow
                                If importData.HasBinaryData Then
                                    Console.WriteLine($"Importing FILES: TableName[{importData.TableName}], Insert BinaryFiles")
                                End If
                                AddValues(rows, importData, pathDirectoryImport, dbAppType)
                                impTable.Rows.Add(rows)
                            Case Else
                                Call Utils.ShowError($"Unknown: {line}", Arguments.Silent)
                                Throw New InvalidOperationException($"Unknown: {line}")
                        End Select
                    End If
                    'SQL Server 2008 				10 o superior (100)
                    If impTable.Rows.Count AndAlso impTable.Rows.Count Mod 4000 = 0 Then
                        ' Writes and clears the buffer each time it reaches a multiple of 4000
                        ' rows, for example after the 4000th row of a table.
                        Call ExecuteBulkCopy(impTable)
                        Call impTable.Rows.Clear()
                    End If

                    ' Reports progress for every non-empty line, in addition to the report made at
                    ' each T line.
                    Call SetStatusImport(count)

                    If CloseWin Then
                        Return IsSuccessfully
                    End If
                End If

            End While
            'IMPORTO LOS REGISTROS QUE QUEDARON SIN INSERTAR EN EL WHILE
            If impTable.Rows.Count Then
                ' Writes the rows still buffered after the last line of the file.
                Call ExecuteBulkCopy(impTable)
                Call impTable.Rows.Clear()
            End If
            If importData IsNot Nothing AndAlso importData.HasIdentity Then Call ReadInformationSchema.SetIdentityInsertOff(importData.TableName)
            dataFile.Close()
        End Using

        If CloseWin Then
            Return IsSuccessfully
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Fills one DataRow from the current V line, writing only columns present in the database.
    ''' Binary columns are loaded from path\BinaryData\&lt;table&gt;, from a file named '&lt;key
    ''' value&gt;.&lt;column name&gt;'. For example, key 42 and column Photo look for a file named
    ''' 42.Photo. The directory is listed again for every row.
    ''' </summary>
    Private Sub AddValues(row As DataRow, impData As ImportData, path As String, dbAppType As DBAppType)

        'LEO LAS COLUMNAS SI EXISTE EN LA DB
        Dim FiledPathBin As String = $"{path}\BinaryData\{impData.TableName}"
        Dim lFilesNames As New List(Of String)
        Dim lFilesNamesExt As New List(Of String)
        Dim directoryFiles As New List(Of String)

        If UtilsFile.ExistDirectory(FiledPathBin) Then
            directoryFiles = UtilsFile.GetListNamesOfPath(FiledPathBin)
            For i = 0 To directoryFiles.Count - 1
                ' Rebuilds each file name from its base name plus its extension without the
                ' leading dot, so the list can be searched for '<key>.<column>' names.
                lFilesNames.Add(UtilsFile.GetFileNameWithOutExtension(directoryFiles(i)))
                Dim ext = UtilsFile.GetExtension(directoryFiles(i)).Remove(0, 1)
                lFilesNamesExt.Add($"{UtilsFile.GetFileNameWithOutExtension(directoryFiles(i))}.{ext}")
            Next
        End If
        ' Holds the value of the first primary key column. It is known only if that column comes
        ' before the binary column in this loop.
        Dim idValue = Nothing

        For i = 0 To impData.Count - 1
            If impData.Item(i).IsExistsInDB Then
                'OBTENGO EL VALOR
                Dim value As Object = impData.Item(i).GetValidValue
                Dim nullable = impData.Item(i).AllowNull
                Dim columnName = $"{impData.Item(i).ColumnName}"

                'OBTENGO EL ID PK
                If impData.HasPrimaryKey Then
                    ' Case-insensitive match against the first primary key column only; with a
                    ' composite key, file names use just the first key part.
                    If columnName.Equals(impData.PrimaryKey(0), StringComparison.CurrentCultureIgnoreCase) Then
                        idValue = value
                    End If
                End If

                'OBTENGO EL VALOR DE LA COLUMNA DEL DIRECTORIO BIN PREFIJADA
                Dim columnType = Utils.ConvertIdToTypeName(impData.Item(i).DataType, dbAppType)
                Dim fullNameFile As String = String.Empty
                If ReadData.IsBinary(columnType) Then
                    ' When no key value has been seen yet, the binary column's own dump value is
                    ' used to name the file.
                    If IsNothing(idValue) Then idValue = value
                    Dim nameFile As String = $"{idValue}.{columnName}"

                    If lFilesNamesExt.Contains(nameFile) Then
                        Dim index = lFilesNamesExt.IndexOf(nameFile)
                        fullNameFile = directoryFiles(index)
                    End If
                    ' If the table's directory holds no files, or no file exists for this key and
                    ' column, the column gets DBNull.
                    If directoryFiles.Count = 0 Then
                        value = DBNull.Value
                    ElseIf UtilsFile.ExistFile(fullNameFile) Then
                        value = UtilsFile.GetBytes(fullNameFile)
                    Else
                        value = DBNull.Value
                    End If
                End If

                ' The literal text NULL in the dump marks a null value. Nullable columns get
                ' DBNull, non-nullable bit columns get False, and other non-nullable columns get
                ' an empty string.
                If value.Equals("NULL") Then
                    If nullable Then
                        'null allow
                        row(columnName) = DBNull.Value
                    Else
                        'null not allow
                        If columnType = "bit" Then
                            row(columnName) = False
                        Else
                            row(columnName) = String.Empty
                        End If
                    End If
                Else
                    If columnType = "bit" Then
                        ' Only the text 1 maps to True; any other value becomes False.
                        Dim val = value.ToString.Equals("1")
                        row(columnName) = val
                    ElseIf columnType = "uniqueidentifier" Then
                        ' New Guid throws FormatException for text that is not a GUID, which
                        ' aborts the import through the Catch in InitComponent.
                        row(columnName) = New Guid(value.ToString)
                    ElseIf columnType = "varchar" Then
                        row(columnName) = value
                    ElseIf columnType = "datetime" Then
                        row(columnName) = Utils.ConvertStringToDateTime(value)
                    Else
                        row(columnName) = value
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the buffered rows on the singleton's connection inside its transaction, so they are
    ''' committed or rolled back with the rest of the import. KeepIdentity keeps the dump's identity
    ''' values instead of letting the server assign new ones. Columns are mapped by name, and a
    ''' write taking longer than 180 seconds times out.
    ''' </summary>
    Private Sub ExecuteBulkCopy(impTable As DataTable)
        Dim conn As SqlConnection = SingletonPattern.GetInstance.DBInfo.Connection
        Dim tran As SqlTransaction = SingletonPattern.GetInstance.Transaction
        Using bulkCopy As New SqlBulkCopy(conn, SqlBulkCopyOptions.KeepIdentity, tran)
            bulkCopy.DestinationTableName = impTable.TableName
            bulkCopy.BulkCopyTimeout = 180
            For Each col As DataColumn In impTable.Columns
                bulkCopy.ColumnMappings.Add(col.ColumnName, col.ColumnName)
            Next
            bulkCopy.WriteToServer(impTable)
        End Using
    End Sub

    ''' <summary>
    ''' A data type with no .NET mapping throws, which aborts the import. A length of -1 leaves
    ''' MaxLength unset.
    ''' </summary>
    Private Sub CreateColumns(impTable As DataTable, impData As ImportData, dbAppType As DBAppType)
        For Each element As ImportDataDetail In impData
            If element.IsExistsInDB Then
                Dim dotNetType = Utils.ConvertIdToDotNetType(element.DataType, dbAppType)
                If dotNetType Is Nothing Then
                    Throw New ArgumentNullException("DATA TYPE ERROR ON BULK IMPORT")
                End If
                Dim col As New DataColumn(element.ColumnName, dotNetType)
                Dim length = Utils.ConvertIdToLength(element.DataType)
                If length <> -1 Then col.MaxLength = length
                impTable.Columns.Add(col)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends 'V|' followed by each skipped column's value and a '|' to the not-imported-columns
    ''' file in the directory of Arguments.ImpexName. Nothing is written when every column exists in
    ''' the target.
    ''' </summary>
    Private Sub AddValuesOfSkippableColumnsToFile(impData As ImportData)
        Dim str = ""
        For Each element As ImportDataDetail In impData
            If Not element.IsExistsInDB Then
                str += $"{element.Value}|"
            End If
        Next
        If Not String.IsNullOrWhiteSpace(str) Then
            Dim list As New List(Of String)
            list.Add($"V|{str}")
            SaveFiles.AddTextToFileNotImportedColumns(Path.GetDirectoryName(Arguments.ImpexName), list)
        End If
    End Sub

    ''' <summary>
    ''' Writes T, F and X lines for the columns missing from the target, in the dump's pipe format.
    ''' For example, skipped columns A and B give 'T|&lt;table&gt;|', 'F|A|B|' and 'X|&lt;type of
    ''' A&gt;|&lt;type of B&gt;|'. Tables with no skipped columns add nothing.
    ''' </summary>
    Private Sub AddTableWithSkippableColumnsToFile(impData As ImportData)
        Dim skippableColumns = New List(Of ImportDataDetail)
        For Each element As ImportDataDetail In impData
            If Not element.IsExistsInDB Then
                skippableColumns.Add(element)
            End If
        Next

        If skippableColumns.Count Then
            Dim list As New List(Of String)
            list.Add($"T|{impData.TableName}|")
            Dim strColumns As String = "F|"
            Dim strTypes As String = "X|"
            For Each column As ImportDataDetail In skippableColumns
                strColumns += $"{column.ColumnName}|"
                strTypes += $"{column.DataType}|"
            Next
            list.Add(strColumns)
            list.Add(strTypes)
            SaveFiles.AddTextToFileNotImportedColumns(Path.GetDirectoryName(Arguments.ImpexName), list)
        End If
    End Sub

    ''' <summary>
    ''' Completes and runs a buffered INSERT, then resets the command text to header and clears the
    ''' parameters so the next batch starts empty. Callers pass an empty header at a table change or
    ''' at the end of the file, because the next X line sets a new header.
    ''' </summary>
    Private Sub ExecuteInsertCommand(command As DbCommand, header As String)

        ' Replaces the trailing comma of the last placeholder group: '<header>(?,?),(?,?),'
        ' becomes '<header>(?,?),(?,?);'.
        command.CommandText = command.CommandText.Remove(command.CommandText.Length - 1) & ";"
        command.ExecuteNonQuery()
        command.CommandText = header
        command.Parameters.Clear()
    End Sub

#End Region

#Region "IMPORT - Create "
    Private Function LongRunningMethodAsyncImportCreate(tableInfos As TableInfoCollection) As Task(Of Boolean)
        Return Task.Run(Function() LongRunningMethodImportCreate(tableInfos))
    End Function

    ''' <summary>
    ''' Loader for LoadType.Update. Non-binary rows become statements from UpdateStructureSql, which
    ''' are buffered and executed together every velocity lines. Binary rows are checked one by one
    ''' against their primary key and then either inserted or updated. When the loader completes
    ''' without a stop, it commits.
    ''' </summary>
    Private Function LongRunningMethodImportCreate(tableInfos As TableInfoCollection) As Boolean
        If CloseWin Then Return IsSuccessfully

        'Obtener las lineas del archivo DMP
        Using dataFile = ReadFiles.ReadFileDataDmpToStreamReader(pathDirectoryImport, filter)
            Dim count As Integer = 0
            Dim atribList As New List(Of String)
            Dim importData As ImportData = Nothing

            Dim singleton = SingletonPattern.GetInstance
            Dim dbAppType = singleton.DBInfo.DBAppType

            'Leer archivo DMP
            While dataFile.Peek <> -1

                'Calcular y informar progress del proceso
                count += 1
                ' Number of lines still expected. Near the end, RegulateSpeed lowers velocity so
                ' that the final lines are flushed one at a time.
                Dim countController = dataSta - count
                Call RegulateSpeed(countController)

                Dim line = dataFile.ReadLine
                line = DecryptedTextIsYes(line)

                'Verificar si la linea no esta vacia
                If Not String.IsNullOrEmpty(line) Then

                    line = Utils.RemoveLastCharIfSeparator(line)
                    Dim data = Utils.ConvertStringToArray(line)

                    'Obtener el id del elemento en la primera posicion
                    Dim id = data.Item(0)
                    data.RemoveAt(0)

                    'Procesar la linea
                    If data.Count <> 0 Then

                        Select Case id
                            Case "O"
                                'Nothing
                            Case "T"
                                If importData IsNot Nothing AndAlso importData.HasIdentity Then
                                    Call ReadInformationSchema.SetIdentityInsertOff(importData.TableName)
                                End If
                                tableName = DataDumpFile.GetTableName(data)
                                Call RegisterLog(tableName)
                                Call ExistTable(tableName)
                                Call ExistPrimaryKeyError(tableName)
                                If CloseWin Then
                                    dataFile.Close()
                                    Return False
                                End If
                                countTable += 1
                                Dim tableInfo = tableInfos.Find(tableName)
                                importData = New ImportData(tableInfo, dbAppType)
                                If importData.HasIdentity Then Call ReadInformationSchema.SetIdentityInsertOn(importData.TableName)
                            Case "F"
                                'Si estoy ante el primer registro, cargo los nombres de las columnas
                                importData.UpdateColumns(data)
                            Case "X"
                                'Si estoy ante el segundo registro cargo los tipos de datos
                                importData.UpdateTypes(data)
                                importData.UpdateTargetInfos(singleton.DBInfo)

                                Call AddTableWithSkippableColumnsToFile(importData)
                            Case "V"
                                'Resto de las lineas
                                importData.UpdateValues(data)
                                Call AddValuesOfSkippableColumnsToFile(importData)
                                If importData.HasBinaryData Then
                                    ' GetValueQuery returns the text NO when no row with this
                                    ' primary key exists; any other result is treated as an
                                    ' existing row.
                                    Dim strPersistentValue As String = ReadInformationSchema.GetValueQuery(ReadData.IfNotExistWithPkStructureSql(importData))
                                    If strPersistentValue.Equals("NO") Then
                                        Console.WriteLine($"Importing FILES: TableName[{tableName}], Not exist - Insert BinaryFiles")
                                        singleton.InsertBinaryFiles(importData, pathDirectoryImport, dbAppType)
                                    Else
                                        Console.WriteLine($"Importing FILES: TableName[{tableName}], Exist - Update BinaryFiles")
                                        singleton.Update(importData, pathDirectoryImport, dbAppType)
                                    End If
                                Else
                                    'construyo el insert
                                    Dim sql As String = ReadData.UpdateStructureSql(importData)
                                    atribList.Add(sql)
                                End If
                            Case Else
                                Call Utils.ShowError($"Unknown: {line}", Arguments.Silent)
                                Throw New InvalidOperationException($"Unknown: {line}")
                        End Select
                    End If

                    If count Mod velocity = 0 Then
                        Call SetStatusImport(count)

                        If atribList.Count <> 0 Then
                            ' All buffered statements are joined with spaces and sent as one
                            ' query; the buffer is then replaced with an empty list.
                            Dim list As String = Utils.ConvertListToString(atribList, " ")

                            'UPDATE
                            Call singleton.ExecuteQuery(list, False)
                        End If
                        atribList = New List(Of String)

                        If CloseWin Then
                            Return IsSuccessfully
                        End If
                    End If

                End If

            End While
            If importData IsNot Nothing AndAlso importData.HasIdentity Then Call ReadInformationSchema.SetIdentityInsertOff(importData.TableName)
            dataFile.Close()

        End Using

        If CloseWin Then
            Return IsSuccessfully
        Else
            ' Commits the singleton's transaction once the whole file has been processed without a
            ' stop.
            SingletonPattern.GetInstance().Commit()
            Return True
        End If
    End Function
#End Region

#Region "IMPORT - Inserting"
    Private Function LongRunningMethodAsyncImportAdding(tableInfos As TableInfoCollection) As Task(Of Boolean)
        Return Task.Run(Function() LongRunningMethodImportAdding(tableInfos))
    End Function

    ''' <summary>
    ''' Loader for LoadType.Add. Non-binary rows become statements from InsertIfNotExistStructureSql
    ''' and are executed in batches, as in the Create loader. Binary rows are inserted only when no
    ''' row with their primary key exists; existing rows are left untouched.
    ''' </summary>
    Private Function LongRunningMethodImportAdding(tableInfos As TableInfoCollection) As Boolean
        If CloseWin Then Return IsSuccessfully

        'Obtener las lineas del archivo DMP
        Using dataFile = ReadFiles.ReadFileDataDmpToStreamReader(pathDirectoryImport, filter)
            Dim count As Integer = 0
            Dim atribList As New List(Of String)       'Atributos
            Dim importData As ImportData = Nothing

            Dim singleton = SingletonPattern.GetInstance
            Dim dbAppType = singleton.DBInfo.DBAppType

            'Leer archivo DMP
            While dataFile.Peek <> -1

                'Calcular y informar progress del proceso
                count += 1
                Dim countController = dataSta - count
                Call RegulateSpeed(countController)

                Dim line = dataFile.ReadLine
                line = DecryptedTextIsYes(line)

                'Verificar si la linea no esta vacia
                If Not String.IsNullOrEmpty(line) Then

                    line = Utils.RemoveLastCharIfSeparator(line)
                    Dim data = Utils.ConvertStringToArray(line)

                    'Obtener el id del elemento en la primera posicion
                    Dim id = data.Item(0)
                    data.RemoveAt(0)

                    'Procesar la linea
                    If data.Count <> 0 Then

                        Select Case id
                            Case "O"
                                'Nothing
                            Case "T"
                                If importData IsNot Nothing AndAlso importData.HasIdentity Then
                                    Call ReadInformationSchema.SetIdentityInsertOff(importData.TableName)
                                End If
                                tableName = DataDumpFile.GetTableName(data)
                                Call RegisterLog(tableName)
                                Call ExistTable(tableName)
                                Call ExistPrimaryKeyError(tableName)
                                If CloseWin Then
                                    dataFile.Close()
                                    Return False
                                End If
                                countTable += 1
                                Dim tableInfo = tableInfos.Find(tableName)
                                importData = New ImportData(tableInfo, dbAppType)
                                If importData.HasIdentity Then Call ReadInformationSchema.SetIdentityInsertOn(importData.TableName)

                            Case "F"

                                'Si estoy ante el primer registro, cargo los nombres de las columnas
                                importData.UpdateColumns(data)
                            Case "X"

                                'Si estoy ante el segundo registro cargo los tipos de datos
                                importData.UpdateTypes(data)
                                importData.UpdateTargetInfos(singleton.DBInfo)

                                Call AddTableWithSkippableColumnsToFile(importData)
                            Case "V"

                                'Resto de las lineas
                                importData.UpdateValues(data)
                                Call AddValuesOfSkippableColumnsToFile(importData)
                                If importData.HasBinaryData Then
                                    Dim strPersistentValue As String = ReadInformationSchema.GetValueQuery(ReadData.IfNotExistWithPkStructureSql(importData))
                                    If strPersistentValue.Equals("NO") Then
                                        Console.WriteLine($"Importing: TableName[{tableName}], Insert BinaryFiles")
                                        singleton.InsertBinaryFiles(importData, pathDirectoryImport, dbAppType)
                                    End If
                                Else
                                    'construyo el insert
                                    Dim sql As String = ReadData.InsertIfNotExistStructureSql(importData)
                                    atribList.Add(sql)
                                End If
                            Case Else
                                ' An unrecognised record id ends this loader with False instead of
                                ' throwing, which makes InitComponent roll back.
                                Return False
                        End Select
                    End If

                    If count Mod velocity = 0 Then
                        Call SetStatusImport(count)

                        If atribList.Count <> 0 Then
                            Dim list As String = Utils.ConvertListToString(atribList, " ")

                            'Insert
                            Call singleton.ExecuteQuery(list, False)
                        End If
                        atribList = New List(Of String)

                        If CloseWin Then
                            Return IsSuccessfully
                        End If
                    End If
                End If

            End While
            If importData IsNot Nothing AndAlso importData.HasIdentity Then Call ReadInformationSchema.SetIdentityInsertOff(importData.TableName)
            dataFile.Close()
        End Using

        If CloseWin Then
            Return IsSuccessfully
        Else
            SingletonPattern.GetInstance().Commit()
            Return True
        End If
    End Function

#End Region

    ''' <summary>
    ''' Does nothing once a stop has been requested. When ArgumentsExtension.SkipDialaog is set,
    ''' each report also asks the window to activate and take focus. The text shows the line count
    ''' against dataSta, the number of tables seen, and the current table.
    ''' </summary>
    Private Sub SetStatusImport(countLines As Integer)
        If Not CloseWin Then
            If ArgumentsExtension.SkipDialaog Then
                OnChangeStateRequested("Activate")
                OnChangeStateRequested("Focus")
            End If
            Call Progress.Report(New ProgressDataflowInfo($"{GlobalStrings.FileLineNumber} ({countLines}/{dataSta})", Nothing, Nothing, $"{GlobalStrings.FoundTables} {countTable}, [{tableName}]",
                                                          Nothing, $"{GlobalStrings.ImportingTable} [{tableName}]", -1, -1, -1, Nothing, countLines, -1, -1, False))
        End If
    End Sub

    ''' <summary>
    ''' Final step after files are copied and temp files removed. It sets CloseWin, stops the timer,
    ''' reports and shows the success message, and asks the window to close. IsSuccessfully is
    ''' returned unchanged.
    ''' </summary>
    Private Function LastTask() As Boolean
        If CloseWin Then Return IsSuccessfully

        Utils.Log.Debug($"Crypted: {Arguments.Crypted}")
        Utils.Log.Debug($"Total Time: {hour} : {min} : {seg}")
        Utils.Log.Debug($"Delete TempFiles, Path:{pathDirectoryImport}")
        Utils.Log.Debug($"Imported: {GlobalStrings.ImportedSuccessfully}")

        CloseWin = True
        Timer.Stop()
        Call Progress.Report(New ProgressDataflowInfo(Nothing, GlobalStrings.ImportedSuccessfully, Nothing, Nothing, Nothing, GlobalStrings.ImportedSuccessfully, -1, -1, -1, Nothing, -1, -1, -1, False))
        Utils.ShowInformation(GlobalStrings.ImportedSuccessfully, Arguments.Silent)
        ArgumentsExtension.CloseLibrary = True
        OnChangeStateRequested("Close")
        Return IsSuccessfully

    End Function

#Region "Methods"
    ''' <summary>
    ''' Decrypts each dump line when the import is marked as encrypted; otherwise the line is
    ''' returned as read.
    ''' </summary>
    Public Function DecryptedTextIsYes(value As String) As String

        If Arguments.Crypted Then
            Return DecryptData.DecryptLine(value)
        Else
            Return value
        End If

    End Function

    ''' <summary>
    ''' Encrypts a line for the filtered dump when the import is encrypted.
    ''' </summary>
    Private Function CryptedTextIsYes(value As String) As String
        If Arguments.Crypted Then
            Return New EncryptData().Encrypt(value, Arguments.Silent)
        Else
            Return value
        End If

    End Function

    ''' <summary>
    ''' Encrypted dumps flush every 10 lines and plain ones every 50.
    ''' </summary>
    Private Sub SetVelocity()
        Dim caut As Integer

        If Arguments.Crypted Then
            caut = 10
        Else
            caut = 50
        End If

        velocity = caut
    End Sub

    ''' <summary>
    ''' Only ever lowers velocity. Once fewer lines remain than the current interval, velocity drops
    ''' to 10, and with fewer than 10 lines remaining it drops to 1, so the count Mod velocity check
    ''' flushes the trailing lines. A negative residue also gives 1.
    ''' </summary>
    Private Sub RegulateSpeed(residue As Integer)
        If residue < velocity Then
            If residue < 10 Then
                velocity = 1
            Else
                velocity = 10
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the error and throws when the table is missing; otherwise returns True.
    ''' </summary>
    Private Function ExistTable(tableName As String) As Boolean
        Dim errMsg As String
        If ReadInformationSchema.ExistTable(tableName).Equals(False) Then
            errMsg = $"Table: {tableName}{vbNewLine}Does not exist in the selected database [{Arguments.DbName}]"
            Call Utils.ShowError(errMsg, Arguments.Silent)
            Throw New InvalidOperationException(errMsg)
        End If

        Return True
    End Function

    ''' <summary>
    ''' A table without a primary key stops the whole import. The message is shown, CloseWin is set,
    ''' the timer is stopped, and the window is asked to close. The message reads the tableName
    ''' field, which every caller sets to this same name just before the call.
    ''' </summary>
    Private Sub ExistPrimaryKeyError(tableName As String)
        If ReadInformationSchema.ExistPrimaryKey(tableName).Equals(False) Then
            Utils.ShowInformation($"Table: {Me.tableName}{vbNewLine}{GlobalStrings.DoesNotHaveAPrimaryKey}", Arguments.Silent)
            ArgumentsExtension.CloseLibrary = True
            CloseWin = True
            Timer.Stop()
            OnChangeStateRequested("Close")
        End If
    End Sub

    ''' <summary>
    ''' Same check as ExistPrimaryKeyError, but it only shows the message and sets no flags.
    ''' </summary>
    Private Sub ExistPrimaryKeyInfo(tableName As String)
        If ReadInformationSchema.ExistPrimaryKey(tableName).Equals(False) Then
            Utils.ShowInformation($"Table: {Me.tableName}{vbNewLine}{GlobalStrings.DoesNotHaveAPrimaryKey}", Arguments.Silent)
        End If
    End Sub

    Private Sub RegisterLog(tableName As String)
        Utils.Log.Debug($"Imported table: {tableName} -loadtype : {Arguments.LoadType.ToString}")
        Console.WriteLine($"Importing: TableName[{tableName}]")
    End Sub

    ''' <summary>
    ''' Answers a window-close request. During a file step it returns True without asking, and once
    ''' CloseWin is set it returns False without asking. Otherwise the user is asked: yes returns
    ''' True, while no calls CloseConsole and returns False. If asking throws, the import is marked
    ''' as failed and stopped, and False is returned.
    ''' </summary>
    Friend Function TryClose() As Boolean
        Dim result = False

        If CloseWinFiles Then
            Return True
        End If

        If Not CloseWin Then
            Utils.Log.Debug("Window_Closing")
            Try
                If Utils.QuestionError(GlobalStrings.AreYouReallyWantToClose, GlobalStrings.Closing) Then
                    result = True
                Else
                    ArgumentsExtension.CloseConsole(Arguments.Silent)
                End If
            Catch ex As Exception
                IsSuccessfully = False
                CloseWin = True
                Timer.Stop()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Calcular el tiempo de ejecucion
    ''' </summary>
    Public Sub DispatcherTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Counts seconds and carries them into minutes and hours; for example, after 3661 ticks
        ' the display reads 1 : 1 : 1.
        seg = seg + 1
        If seg.Equals(60) Then
            seg = 0
            min = min + 1
        End If

        If min.Equals(60) Then
            min = 0
            hour = hour + 1
        End If
        Dim tiempo As String = $"{hour} : {min} : {seg}"

        ' Only the fifth position, the elapsed time, is filled; the other positions carry Nothing
        ' or -1.
        Call Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, tiempo, Nothing, -1, -1, -1, Nothing, -1, -1, -1, False))
    End Sub

    ''' <summary>
    ''' Entry point: starts a one-second timer and launches InitComponent. Because InitComponent is
    ''' an Async Sub, Start returns once it reaches its first Await that does not complete
    ''' immediately.
    ''' </summary>
    Friend Sub Start()
        'Set timer
        AddHandler Timer.Tick, AddressOf DispatcherTimer_Tick
        Timer.Interval = New TimeSpan(0, 0, 1)
        Timer.Start()

        InitComponent(Arguments.TblNamesList, Arguments.ImpexName)
    End Sub
#End Region

    ''' <summary>
    ''' Runs on the context captured by _Progress; assigning ProgressInfo raises PropertyChanged for
    ''' bindings.
    ''' </summary>
    Private Sub ProgressChanged(sender As Object, e As ProgressDataflowInfo)
        ProgressInfo = e
    End Sub

    ''' <summary>
    ''' Raised with the texts Activate, Focus and Close to ask the window to act.
    ''' </summary>
    Public Event ChangeStateRequested(action As String)

    Protected Overridable Sub OnChangeStateRequested(action As String)
        RaiseEvent ChangeStateRequested(action)
    End Sub

    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region "INITIALIZE APP"
    ''' <summary>
    ''' Inicializar sub modulo IMPORT
    ''' </summary>
    Private Async Sub InitComponent(tableList As TableInfoCollection, pathDirectory As String)
        ' Runs the import: extract or reuse the dump, verify encryption, filter when the selection
        ' differs from the dump, then run the loader chosen by LoadType. After that it copies
        ' extra directories, deletes temp files and finishes. Exceptions are logged and shown
        ' here, and the Finally always commits or rolls back, resets the singleton and asks the
        ' window to close.
        Try

            Title = $"{GlobalStrings.Import} [{Arguments.DbName}]"

            If Utils.HasWpf Then UIHelper.SetWaitCursor()

            'CAPTURO LOS PARAMETROS DEFINIDOS EN EL FORMULARIO Y CREO EL NOMBRE DEL ARCHIVO
            SetVelocity()

            ' When the zip is already extracted, the files are read directly from
            ' Arguments.TempDir.
            If Not ArgumentsExtension.ZipIsExtracted Then
                pathDirectoryImport = Await AsyncUnZip(pathDirectory)
            Else
                pathDirectoryImport = Arguments.TempDir
            End If

            'Leo del archivo sta de la cantidad de registros
            dataSta = ReadFiles.ReadFileDataStaToInt(Me.pathDirectoryImport)

            'VERIFICO SI ES ENCRYPTADO O NO
            If Not ReadFiles.VerifyIsCrypted(Me.pathDirectoryImport, filter, Arguments.Crypted) Then
                ' A False result from VerifyIsCrypted shows the error and throws, which ends in a
                ' rollback.
                Call Utils.ShowError(GlobalStrings.ErrorInTheData_dmpFilePleaseCheckIfItIsNotEncrypted, Arguments.Silent)
                Throw New InvalidOperationException(GlobalStrings.ErrorInTheData_dmpFilePleaseCheckIfItIsNotEncrypted)
            End If

            'Obtener informacion de las tablas del DMP
            Dim countTablesDataDump As Integer
            ' Opens data_dmp.txt only to count its tables. When no tables are selected, every
            ' table in the dump is imported.
            Using fileInfo = New DumpFile(Path.Combine(Me.pathDirectoryImport, "data_dmp.txt"), 0, False)
                countTablesDataDump = fileInfo.DataDumpFile.Tables.Count
                If tableList.Count = 0 Then tableList = fileInfo.DataDumpFile.TableInfos
            End Using

            'APLICAR FILTRO si el usuario no selecciono tablas en el dialogo de inicio.
            'Podria pasar que quiera importar solo nombre de tablas particulares o todo el archivo DMP.
            If tableList.Count <> countTablesDataDump Then
                ' Example: with a dump of 12 tables, selecting 3 runs the filter. An empty
                ' selection becomes all 12, so no filter runs.
                Await AsyncFilter(Utils.ConvertTableInfoToListString(tableList))
            End If

            ' Resets the count to 0 with dataSta as the total, after any filter has replaced
            ' dataSta.
            Progress.Report(New ProgressDataflowInfo(Nothing,
                                                     Nothing,
                                                     Nothing,
                                                     Nothing,
                                                     Nothing,
                                                     Nothing,
                                                     -1,
                                                     -1,
                                                     -1,
                                                     Nothing,
                                                     0,
                                                     dataSta,
                                                     0,
                                                     False))

            Call Utils.Log.Debug("Start: Execute migration of database")
            Call Utils.Log.Debug($"Parameters: {ArgumentsExtension.Print(Arguments)}")
            Call Utils.Log.Debug($"Open Interface: Import")
            Call Utils.Log.Debug($"Path Import: {pathDirectoryImport}")

            'VERIFICA TIPO DE CARGA PARA IMPORTAR EL ALL DEL DATADUMP

            'IMPORT TASK
            Call Utils.Log.Debug($"Starting: AsyncTask Import")
            ' LoadType.Update is handled by the Create loader. Any other value leaves
            ' IsSuccessfully at its current value, which is False unless something set it.
            Select Case Arguments.LoadType
                Case LoadType.Add
                    IsSuccessfully = Await ImportDatabaseAsyncAdding(tableList)
                Case LoadType.Overwrite
                    IsSuccessfully = Await ImportDatabaseAsyncOverwriting(tableList)
                Case LoadType.Update
                    IsSuccessfully = Await ImportDatabaseAsyncCreate(tableList)
            End Select

            'Import files binary
            If IsSuccessfully Then

                'Copy ZipDir, BabDir, RptDir
                Await CopyFilesFromZipAsync()

                ' Temp files are deleted only after a successful import and copy.
                Await AsyncDeleteFiles(Arguments.TempDir)
                'FINALIZO
                IsSuccessfully = LastTask()
            End If

        Catch ex As Exception
            ' Every exception ends here with IsSuccessfully False, including those thrown inside
            ' the awaited background tasks.
            Utils.Log.Error(ex)
            IsSuccessfully = False
            Call Utils.MessageError(Utils.LogCatchToString(ex), Arguments.Silent)
            Call Utils.ShowError($"[{GlobalStrings.Import}]{vbCrLf}{ex.Message}", Arguments.Silent)
        Finally

            If IsSuccessfully Then
                ' Commits or rolls back the singleton's transaction according to the outcome;
                ' RebootInstance then resets the singleton.
                SingletonPattern.GetInstance().Commit()
            Else
                SingletonPattern.GetInstance().Rollback()
            End If
            SingletonPattern.RebootInstance()
            CloseWin = True
            ArgumentsExtension.CloseLibrary = True
            OnChangeStateRequested("Close")
            If Utils.HasWpf Then UIHelper.RemoveWaitCursor()
        End Try
    End Sub
#End Region

#Region "UnZip Asyn"

    ''' <summary>
    ''' CloseWinFiles stays True for the whole extraction, so a close request is accepted without
    ''' asking. The report's flag is set at the start and cleared at the end.
    ''' </summary>
    Private Async Function AsyncUnZip(pathDirectory As String) As Task(Of String)
        CloseWinFiles = True

        'Enviar progreso descomprimir
        Call Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, True))

        Dim result = Await LongRunningMethodAsyncUnZip(pathDirectory)

        CloseWinFiles = False
        Call Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, False))

        Return result
    End Function

#End Region

#Region "Copy Files from /Zip Bab Rpt/ Asyn"

    Private Async Function CopyFilesFromZipAsync() As Task
        If Not String.IsNullOrEmpty(Arguments.ZipDir) Then
            Dim sourceDirectoryName = $"{pathDirectoryImport}\ZipDir"
            ' Sets the number of files in the source folder as the total before copying.
            ' Directory.GetFiles counts only top-level files and throws if the folder is absent,
            ' which fails the import.
            Call Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, Directory.GetFiles(sourceDirectoryName).Count, -1, False))
            Await AsyncCopyDirectory(sourceDirectoryName, Arguments.ZipDir)
        End If

        If Not String.IsNullOrEmpty(Arguments.BabDir) Then
            Dim sourceDirectoryName = $"{pathDirectoryImport}\BabDir"
            Call Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, Directory.GetFiles(sourceDirectoryName).Count, -1, False))
            Await AsyncCopyDirectory(sourceDirectoryName, Arguments.BabDir)
        End If

        If Not String.IsNullOrEmpty(Arguments.RptDir) Then
            Dim sourceDirectoryName = $"{pathDirectoryImport}\RptDir"
            Call Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, Directory.GetFiles(sourceDirectoryName).Count, -1, False))
            Await AsyncCopyDirectory(sourceDirectoryName, Arguments.RptDir)
        End If
    End Function

    Private Async Function AsyncCopyDirectory(sourceDirectoryName As String, destinationDirectoryName As String) As Task(Of Boolean)
        CloseWinFiles = True
        Call Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, True))

        Dim result = Await LongRunningMethodAsyncCopyDirectory(sourceDirectoryName, destinationDirectoryName)

        CloseWinFiles = False
        Call Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, False))

        Return result
    End Function

#End Region

#Region "Filter Asyn"
    ''' <summary>
    ''' Sets the total to the number of selected tables before filtering; LongRunningMethodFilter
    ''' reports the running count.
    ''' </summary>
    Private Async Function AsyncFilter(tableList As List(Of String)) As Task(Of Boolean)
        CloseWinFiles = True

        Call Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, tableList.Count, -1, False))

        Dim result = Await LongRunningMethodAsyncFilter(tableList)

        CloseWinFiles = False

        Return result
    End Function

#End Region

#Region "Delete Asyn"
    Private Async Function AsyncDeleteFiles(dir As String) As Task(Of Boolean)
        CloseWinFiles = True

        Call Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, True))

        Dim result = Await LongRunningMethodAsyncDeleteTempFiles(dir)

        CloseWinFiles = False
        Call Progress.Report(New ProgressDataflowInfo(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1, Nothing, -1, -1, -1, False))

        Return result
    End Function

#End Region

#Region "IMPORT - Overwriting "

    ''' <summary>
    ''' Disables foreign keys on the listed tables so that rows referencing other tables can be
    ''' inserted in dump order. They are re-enabled only after a successful load. A failure at
    ''' either step returns False at once.
    ''' </summary>
    Private Async Function ImportDatabaseAsyncOverwriting(tableInfos As TableInfoCollection) As Task(Of Boolean)
        If CloseWin Then Return IsSuccessfully

        If Not ReadInformationSchema.DisableForeignKeys(tableInfos) Then
            IsSuccessfully = False
            Return IsSuccessfully
        End If

        IsSuccessfully = Await LongRunningMethodAsyncImportOverwriting(tableInfos)

        If Not IsSuccessfully Then Return IsSuccessfully

        If Not ReadInformationSchema.EnableForeignKeys(tableInfos) Then
            IsSuccessfully = False
            Return IsSuccessfully
        End If

        Utils.Log.Debug($"Finish: AsyncTask Import Overwrite")
        Return IsSuccessfully

    End Function
#End Region

#Region "IMPORT - Create"
    ''' <summary>
    ''' Runs the Create loader, which is the one used for LoadType.Update.
    ''' </summary>
    Private Async Function ImportDatabaseAsyncCreate(tableInfos As TableInfoCollection) As Task(Of Boolean)
        If CloseWin Then Return IsSuccessfully

        IsSuccessfully = Await LongRunningMethodAsyncImportCreate(tableInfos)

        Utils.Log.Debug($"Finished: AsyncTask Import")
        Return IsSuccessfully

    End Function
#End Region

#Region "IMPORT - Adding "

    ''' <summary>
    ''' Runs the Adding loader for LoadType.Add and stores its result in IsSuccessfully.
    ''' </summary>
    Private Async Function ImportDatabaseAsyncAdding(tableInfos As TableInfoCollection) As Task(Of Boolean)
        If CloseWin Then Return IsSuccessfully

        IsSuccessfully = Await LongRunningMethodAsyncImportAdding(tableInfos)

        Utils.Log.Debug($"Finish: AsyncTask Import Adding")
        Return IsSuccessfully

    End Function
#End Region

End Class
