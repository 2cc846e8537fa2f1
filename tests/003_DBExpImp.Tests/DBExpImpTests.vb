Imports System.Data.Common
Imports System.Data.Odbc
Imports System.IO
Imports System.IO.Compression
Imports Ixtelix.Core.Logging
Imports Ixtelix.Data.Core
Imports Ixtelix.DBExpImp.Api
Imports Xunit

Public Class DBExpImpTests

    Private Shared Function NewDir() As String
        ' Each call gets its own random folder, so tests do not share files. The folders are not
        ' deleted afterwards.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "dbexpimp-tests", Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Starts the program as the README does (mono Ixtelix.DBExpImp.Api.exe ...), with no input.
    ''' </summary>
    Private Shared Function RunTool(ByRef output As String, ParamArray switches As String()) As Integer
        ' The path of the tool's own assembly is handed to mono as the program to run.
        Dim exe As String = GetType(Arguments).Assembly.Location
        ' The switches are joined with single spaces and no quoting, so a switch value that
        ' contains a space would split into two arguments.
        Dim psi As New ProcessStartInfo("mono", $"""{exe}"" {String.Join(" ", switches)}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        Using p As Process = Process.Start(psi)
            ' Closing standard input means a prompt reads end of input instead of waiting forever.
            p.StandardInput.Close()
            ' Output is read to the end before WaitForExit. Waiting first could block once the
            ' output fills the pipe.
            output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Writes a dump the way the export does (data_dmp.txt, BinaryData, data_sta.txt,
    ''' table_names.txt and a copy of the report folder in a temp folder, then the zip) and
    ''' returns the zip's path.
    ''' </summary>
    Private Shared Function WriteDumpZip(dir As String, args As Arguments) As String
        Dim tmp As String = Path.Combine(dir, "tmp")
        Dim header As DumpHeader = args.CreateDumpHeader()
        ' No server is asked here, so the dump header's version is set by hand.
        header.DBAppVersion = "10.11"
        Dim context As New Context With {.DoAlgorithm = New ReadTableNameStrategy()}
        ' The plain first line of the dump. CryptedDump_LinesEncodedAndRecognised shows that an
        ' encoded dump is recognised by the encoded form of this line.
        SaveFiles.AddTextToFileDMP(tmp, "# Uncompilierte Datei")
        SaveFiles.AddTextToFileDMP(tmp, New ReadDatabaseName().ConvertDatabaseNameToMigrationFormat(header, args))
        SaveFiles.AddTextToFileDMP(tmp, context.ConvertToMigrationFormat("tblA"))
        ' The lines are F for field names, X for one type entry per field and V for one row each.
        ' "a|b" goes through FormatingDelimiters because | separates fields, and k2's Name is the
        ' literal NULL.
        SaveFiles.AddTextToFileDMP(tmp, New List(Of String) From {"F|TheKey|mndnbr|Name|Photo|", "X|1,36|2|1,50|6,-1|",
                                   "V|k1|3|" & Utils.FormatingDelimiters("a|b") & "|123|", "V|k2|3|NULL|456|"})
        UtilsFile.CreateDirectory(Path.Combine(tmp, "BinaryData", "tblA"))
        UtilsFile.CreateFile(Path.Combine(tmp, "BinaryData", "tblA", "k1.Photo"), {1, 2, 3, 4})
        ' The sum is 7, which ExportFiles_WrittenIntoTheZip reads back from data_sta.txt.
        SaveFiles.SaveFileSTA(tmp, 2 + 2 * 1 + 3)
        Dim rptDir As String = Path.Combine(dir, "rpt")
        UtilsFile.CreateDirectory(rptDir)
        File.WriteAllText(Path.Combine(rptDir, "r1.rpt"), "report")
        ' Copying the report folder into RptDir is what makes the header report HasRptDir as True.
        UtilsFile.CopyDirectories(rptDir, Path.Combine(tmp, "RptDir"), False)
        ' This writes the line "tblA|[mndnbr] = 3|", which ExportFiles_WrittenIntoTheZip checks.
        args.TblNamesList.SaveAsTxt(Path.Combine(tmp, "table_names.txt"))
        Dim zip As String = Path.Combine(dir, "db1.zip")
        FileExport.SaveFileToZip(tmp, zip)
        Return zip
    End Function

    Private Shared Function NewExportArgs() As Export
        ' MndNbr 3 matches the table's filter and the header's CompanyNr. DbType MSSqlServer
        ' becomes the header's DBAppName "MS SQL Server".
        Dim args As New Export With {.Flavour = FlavourType.Obolus, .MndNbr = 3, .Buyr = 2024, .DbName = "db1",
                                     .DbType = DataBaseType.MSSqlServer}
        args.TblNamesList.Add(New TableInfo("tblA", "[mndnbr] = 3"))
        Return args
    End Function

    ''' <summary>
    ''' The MariaDB scratch database (IXTELIX_TEST_ODBC, see .ci/db).
    ''' </summary>
    Private Shared ReadOnly OdbcConnectionString As String = Environment.GetEnvironmentVariable("IXTELIX_TEST_ODBC")

    Private Shared Function Sql(ParamArray statements As String()) As Object
        Return SqlIn("ixtest", statements)
    End Function

    Private Shared Function SqlIn(database As String, ParamArray statements As String()) As Object
        Dim result As Object = Nothing
        ' Each database has a data source of its name (.ci/db). Mono's ChangeDatabase fails now and
        ' then with the MariaDB driver (HY001), so the connection opens on that database instead.
        Dim cs As New DbConnectionStringBuilder With {.ConnectionString = OdbcConnectionString}
        ' Only the DSN is replaced, so UID, PWD and the other settings from IXTELIX_TEST_ODBC are
        ' kept.
        cs("DSN") = database
        Using cn As New OdbcConnection(cs.ConnectionString)
            cn.Open()
            For Each stmt As String In statements
                Using cmd As New OdbcCommand(stmt, cn)
                    ' Only the last statement's scalar is returned. For statements without a
                    ' result set, ExecuteScalar gives Nothing.
                    result = cmd.ExecuteScalar()
                End Using
            Next
        End Using
        Return result
    End Function

    <Fact>
    Public Sub CommandLine_PrintsHelpVersionLogo_AndRefusesWhatIsMissing()
        Dim out As String = Nothing
        Assert.Equal(0, RunTool(out, "-?"))
        Assert.Contains("Usage:", out)
        Assert.Equal(0, RunTool(out, "-h", "-silent:yes"))
        Assert.Contains("Usage:", out)
        Assert.Equal(0, RunTool(out, "-version", "-silent:yes"))
        Assert.Contains("DBExpImp Command Line Tool" & vbCrLf & "[Version ", out)
        Assert.Equal(0, RunTool(out, "-logo", "-silent:yes"))
        Assert.Contains("Ixtelix AG Providing Solutions", out)
        ' The run lacks -pw, so it exits with 1 and names -pw under the missing-parameters
        ' message.
        Assert.Equal(1, RunTool(out, "-e", "-flavour:1", "-dbtype:1", "-conn:1", "-login:x", "-silent:yes"))
        Assert.Contains(GlobalStrings.TheFollowingParametersAreMissing & vbCrLf & "-pw", out)
        ' A switch given twice is refused as an incorrect argument.
        Assert.Equal(1, RunTool(out, "-i", "-i", "-silent:yes"))
        Assert.Contains(GlobalStrings.IncorrectArgument & vbCrLf & "-i", out)
        ' A value that does not convert ends the run with its error, before any validation.
        Assert.Equal(1, RunTool(out, "-silent:yes", "-e", "-buyr:x", "-flavour:1"))
        Assert.Contains(GlobalStrings.IncorrectArgument & vbCrLf, out)
        Assert.DoesNotContain(GlobalStrings.TheFollowingParametersAreMissing, out)
        ' A connection that fails shows the settings to check, the password masked.
        Dim zip As String = Path.Combine(NewDir(), "db1.zip")
        File.WriteAllText(zip, "")
        Assert.Equal(1, RunTool(out, "-i", "-flavour:1", "-dbtype:1", "-conn:2", "-server:127.0.0.1", "-dbname:x", "-login:x", "-pw:s3cret",
                                "-impexname:" & zip, "-mndname:3", "-loadtype:o", "-silent:yes"))
        ' Each setting is printed as "switch : value" on its own line, with the password replaced
        ' by ****.
        Assert.Contains("-login : x" & vbCrLf & "-pw : ****", out)
        Assert.DoesNotContain("s3cret", out)
    End Sub

    <Fact>
    Public Sub Instantiate_TakesEachValueForItsOwnSwitch()
        Dim args As New Import()
        ArgumentsExtension.Instantiate(args, New List(Of String) From {
            "tool.exe", "-e", "-babdir:C:\Help", "-pw:x/odbc:y", "-dbtype:1", "-loadtype:o", "-tblnames:a, b", "-silent:Yes"})
        Assert.False(args.Help)
        Assert.Equal("C:\Help", args.BabDir)
        Assert.Equal("x/odbc:y", args.Pw)
        Assert.Null(args.Odbc)
        ' The -e switch sets the Export process type even though the object is an Import.
        Assert.Equal(ImpExpProcess.Export, args.ProcessType)
        Assert.Equal(LoadType.Overwrite, args.LoadType)
        Assert.True(args.Silent)
        Assert.Equal({"a", "b"}, Utils.ConvertTableInfoToListString(args.TblNamesList))
    End Sub

    <Fact>
    Public Sub Arguments_SavedToXmlAndLoadedBack()
        Dim file As String = Path.Combine(NewDir(), "GeneratorBatchArgs.xml")
        Dim saved As New Arguments With {.Flavour = FlavourType.Vastum, .DbName = "db1", .LoadType = LoadType.Update,
                                         .MndNbr = 7, .TblNamesFile = "t1,t2"}
        saved.TableList.Add(New TableInfoRow("t1", "[companynr] = 7", True))
        saved.Save(file)
        ' Save clears HasChanges.
        Assert.False(saved.HasChanges)

        Dim loaded As New Arguments
        loaded.Load(file)
        Assert.Equal(FlavourType.Vastum, loaded.Flavour)
        Assert.Equal("db1", loaded.DbName)
        Assert.Equal(LoadType.Update, loaded.LoadType)
        Assert.Equal(7, loaded.MndNbr)
        ' The comma-separated TblNamesFile comes back as the table names list.
        Assert.Equal({"t1", "t2"}, Utils.ConvertTableInfoToListString(loaded.TblNamesList))
        Assert.Equal("[companynr] = 7", loaded.TableList.Single().Where)
        Assert.False(loaded.HasChanges)
    End Sub

    <Fact>
    Public Sub ExportFiles_WrittenIntoTheZip()
        Dim dir As String = NewDir()
        Dim zip As String = WriteDumpZip(dir, NewExportArgs())
        Using archive As ZipArchive = ZipFile.OpenRead(zip)
            ' Backslashes are turned into slashes and the names are sorted ordinally, so the
            ' upper-case BinaryData and RptDir come before the lower-case files.
            Assert.Equal({"BinaryData/tblA/k1.Photo", "RptDir/r1.rpt", "data_dmp.txt", "data_sta.txt", "table_names.txt"},
                         archive.Entries.Select(Function(e) e.FullName.Replace("\", "/")).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray())
        End Using
        Assert.Equal(7, ReadFiles.ReadFileDataStaToInt(Path.Combine(dir, "tmp")))
        Assert.Equal({"tblA|[mndnbr] = 3|"}, File.ReadAllLines(Path.Combine(dir, "tmp", "table_names.txt")))
    End Sub

    <Fact>
    Public Sub ImportFiles_DumpFileReadsHeaderTablesAndBinaryData()
        Dim zip As String = WriteDumpZip(NewDir(), NewExportArgs())
        Dim header As New DumpHeader
        Assert.True(header.ReadDumpHeaderFromZip(zip))
        Assert.Equal(2, header.OptionCode)
        Assert.True(header.HasRptDir)
        Assert.False(header.HasBabDir)
        Assert.Equal("[mndnbr] = 3", TableInfoExtensions.ReadTableInfoFileFromZip(zip).Single().Where)

        ' An explicit folder entry for the table's binary folder is no binary file.
        Using archive As ZipArchive = ZipFile.Open(zip, ZipArchiveMode.Update)
            ' The name ends with a slash, which makes this a folder entry. BinaryFileNames below
            ' must still list only k1.Photo.
            archive.CreateEntry("BinaryData/tblA/")
        End Using
        Using dump As New DumpFile(zip)
            Assert.True(dump.IsArchive)
            Assert.False(dump.DataDumpFile.IsCrypted)
            Assert.Equal(3, dump.Header.CompanyNr)
            Assert.Equal(2024, dump.Header.BusinessYearNr)
            Assert.Equal("db1", dump.Header.DBName)
            Assert.Equal("MS SQL Server", dump.Header.DBAppName)
            Dim table = dump.DataDumpFile.Tables.Single()
            Assert.Equal("tblA", table.TableName)
            ' Two rows, one for each V line that WriteDumpZip wrote.
            Assert.Equal(2, table.RowCount)
            Assert.Equal({"TheKey"}, table.PrimaryKey)
            Assert.True(table.HasBinaryData)
            Assert.Equal({"k1.Photo"}, table.BinaryFileNames)
            ' The file is found by key and column: k1 and Photo give k1.Photo under
            ' BinaryData/tblA.
            Assert.Equal(New Byte() {1, 2, 3, 4}, dump.DataDumpFile.ReadBinData(table, "k1", "Photo"))
        End Using
    End Sub

    <Fact>
    Public Sub DataDumpFile_OpenedByPath_ReadsItsTablesUpToAnEmptyLastOne()
        Dim dir As String = NewDir()
        Dim args As Export = NewExportArgs()
        Dim header As DumpHeader = args.CreateDumpHeader()
        header.DBAppVersion = "10.11"
        Dim dmp As String = Path.Combine(dir, "data_dmp.txt")
        File.WriteAllLines(dmp, {"# Uncompilierte Datei", New ReadDatabaseName().ConvertDatabaseNameToMigrationFormat(header, args),
                                 "T|tblA|", "F|TheKey|Name|Photo|", "X|1,36|1,50|6,-1|", "V|k1|a|123|", "T|tblB|", "F|TheKey|", "X|1,36|"})
        ' The dump is opened by path, so its BinaryData folder is looked for beside data_dmp.txt.
        UtilsFile.CreateDirectory(Path.Combine(dir, "BinaryData", "tblA"))
        UtilsFile.CreateFile(Path.Combine(dir, "BinaryData", "tblA", "k1.Photo"), {1, 2})
        Using dump As New DataDumpFile(dmp, Nothing)
            Assert.Equal(3, dump.Header.CompanyNr)
            Assert.Equal({"tblA", "tblB"}, dump.Tables.Select(Function(t) t.TableName).ToArray())
            Assert.Equal(1, dump.Tables(0).RowCount)
            Assert.Equal(0, dump.Tables(1).RowCount)
            Assert.Empty(dump.ReadDataFromDump(dump.Tables(1)).Rows)
            Dim row As DataRow = dump.ReadDataFromDump(dump.Tables(0)).Rows.Cast(Of DataRow).Single()
            Assert.Equal("a", row("Name"))
            ' Photo is filled from the binary file, not from the 123 in the V line.
            Assert.Equal(New Byte() {1, 2}, row("Photo"))
        End Using
    End Sub

    <Fact>
    Public Sub CryptedDump_LinesEncodedAndRecognised()
        Dim dir As String = NewDir()
        Dim line As String = New EncryptData().Encrypt("# Uncompilierte Datei", True)
        Assert.NotEqual("# Uncompilierte Datei", line)
        SaveFiles.AddTextToFileDMP(dir, line)
        Assert.True(ReadFiles.VerifyIsCrypted(dir, False, True))
        Assert.Equal("V|1|a|", DecryptData.DecryptLine(New EncryptData().Encrypt("V|1|a|", True)))
        ' A whole encoded dump is known by its first line and read back.
        Dim args As Export = NewExportArgs()
        Dim written As DumpHeader = args.CreateDumpHeader()
        written.DBAppVersion = "10.11"
        ' WriteAllLines replaces what AddTextToFileDMP wrote above. The header is then read from
        ' the encoded second line.
        File.WriteAllLines(Path.Combine(dir, "data_dmp.txt"), {line, New EncryptData().Encrypt(
            New ReadDatabaseName().ConvertDatabaseNameToMigrationFormat(written, args), True)})
        Assert.True(New DumpHeader().ReadDumpHeader(Path.Combine(dir, "data_dmp.txt")))
    End Sub

    <Fact>
    Public Sub LiteralSql_EmptyAndNullNumbersOfAKeylessRow()
        Dim impData As New ImportData(New TableInfo("tblB"), Ixtelix.Data.Info.DBAppType.MSSql)
        impData.UpdateColumns(New List(Of String) From {"Amount", "Qty"})
        impData.UpdateTypes(New List(Of String) From {"2", "2"})
        ' For these columns, both the literal NULL and an empty string become SQL NULL.
        impData.UpdateValues(New List(Of String) From {"NULL", ""})
        Assert.Equal("INSERT INTO [tblB]([Amount],[Qty]) VALUES (NULL,NULL)", impData.CreateInsertStmt())
        ' The table has no key, so the WHERE clause matches on every column, and NULL values are
        ' compared with IS NULL.
        Assert.Equal("UPDATE [tblB] SET [Amount] = NULL,[Qty] = NULL WHERE ([Amount] IS NULL) AND ([Qty] IS NULL)", impData.CreateUpdateStmt())
    End Sub

    <Fact>
    Public Sub OptimizeTableInfoCollection_OrsTheFiltersOfATable()
        Dim infos As New TableInfoCollection From {
            New TableInfo("tblA", "((a = 1) OR b = 2) AND (c = 3 OR (d = 4))"), New TableInfo("tblA", "e = 5")}
        ' The two filters of the same table are merged into one. Each is wrapped in parentheses
        ' and the two are joined with OR.
        Assert.Equal("(((a = 1) OR b = 2) AND (c = 3 OR (d = 4))) OR (e = 5)", infos.OptimizeTableInfoCollection().Single().Where)
    End Sub

    ''' <summary>
    ''' Makes the checks that Export.Start and Import.Start(silent) make, then runs the view model
    ''' that their progress window starts when loaded, and waits until it asks the window to close.
    ''' </summary>
    Private Shared Function RunEngine(args As Arguments) As Boolean
        Dim cs As New DbConnectionStringBuilder With {.ConnectionString = OdbcConnectionString}
        ' The login and password are taken from the UID and PWD of IXTELIX_TEST_ODBC, so that
        ' string must contain both.
        args.Conn = ConnType.ODBC : args.DbType = DataBaseType.MSSqlServer : args.Login = CStr(cs("UID")) : args.Pw = CStr(cs("PWD"))
        args.Flavour = FlavourType.Vastum : args.MndNbr = 3 : args.Silent = True
        args.TblNamesList.Add(New TableInfo("tblDbx"))
        ' SERVERPROPERTY stands in for SQL Server's built-in, which the dump header asks for the server version.
        SqlIn(args.Odbc, "DROP FUNCTION IF EXISTS SERVERPROPERTY", "CREATE FUNCTION SERVERPROPERTY(name VARCHAR(128)) RETURNS VARCHAR(128) RETURN VERSION()")
        Assert.True(GlobalValidations.Validate(args, False, False))
        ' SkipDialaog is Shared and is never reset, so it holds for every later run in the
        ' process.
        ArgumentsExtension.SkipDialaog = True
        Dim closed As New Threading.ManualResetEventSlim()
        If TypeOf args Is Import Then
            Dim importModel As New NewImportProgressViewModel(args)
            ' The run's end is detected when the model requests "Close". The wait of 60000 ms, or
            ' one minute, turns a hung run into a failed assertion.
            AddHandler importModel.ChangeStateRequested, Sub(action) If action = "Close" Then closed.Set()
            importModel.Start()
            Assert.True(closed.Wait(60000))
            Return importModel.IsSuccessfully
        End If
        Dim exportModel As New NewExportProgressViewModel(args)
        AddHandler exportModel.ChangeStateRequested, Sub(action) If action = "Close" Then closed.Set()
        exportModel.Start()
        Assert.True(closed.Wait(60000))
        Return exportModel.IsSuccessfully
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ExportAndImport_PutTheClientsRowsIntoAnotherDatabase(crypted As Boolean)
        Dim create As String = "CREATE TABLE tblDbx (TheKey INT PRIMARY KEY, companynr INT NOT NULL, Name VARCHAR(50) NULL, Born DATE NULL, " &
                               "Changed DATETIME NULL, Amount DECIMAL(10,2) NULL, Active BIT NOT NULL, Photo VARBINARY(100) NULL)"
        ' This builds one string per company 3 row, ordered by TheKey. NULL values show as '-' and
        ' Photo is shown as hex, so both databases can be compared with a single value.
        Dim rows As String = "SELECT GROUP_CONCAT(CONCAT_WS('/', TheKey, companynr, IFNULL(Name, '-'), IFNULL(Born, '-'), IFNULL(Changed, '-'), " &
                             "IFNULL(Amount, '-'), Active, IFNULL(HEX(Photo), '-')) ORDER BY TheKey SEPARATOR ';') FROM tblDbx WHERE companynr = 3"
        ' Row 1 puts |, double quotes and a line break into Name. Row 3 belongs to company 4, and
        ' the count of 2 below shows that it is not carried over.
        SqlIn("ixtest", "DROP TABLE IF EXISTS tblDbx", create, "INSERT INTO tblDbx VALUES (1, 3, CONCAT('a|b ""q""', CHAR(10), 'c'), '2024-02-29', " &
              "'2024-02-29 13:45:10', 1234.5, 1, 0x00FF7C0A), (2, 3, NULL, NULL, NULL, NULL, 0, NULL), (3, 4, 'other', NULL, NULL, 1, 1, NULL)")
        ' The import database starts with the same table, empty.
        SqlIn("ixtest_imp", "DROP TABLE IF EXISTS tblDbx", create)
        Dim zip As String = Path.Combine(NewDir(), "db1.zip")
        Assert.True(RunEngine(New Export With {.Odbc = "ixtest", .ImpexName = zip, .Crypted = crypted}))
        ' Both runs use the same Crypted value, so the import reads the dump in the form the
        ' export wrote it.
        Assert.True(RunEngine(New Import With {.Odbc = "ixtest_imp", .ImpexName = zip, .Crypted = crypted, .LoadType = LoadType.Overwrite}))
        Assert.Equal(SqlIn("ixtest", rows), SqlIn("ixtest_imp", rows))
        Assert.Equal(2L, Convert.ToInt64(SqlIn("ixtest_imp", "SELECT COUNT(*) FROM tblDbx")))
    End Sub

    <Fact>
    Public Sub Export_FailsWhenABinaryFileCannotBeWritten()
        ' The key names the file, and a key holding a slash names a folder that does not exist.
        SqlIn("ixtest", "DROP TABLE IF EXISTS tblDbx", "CREATE TABLE tblDbx (TheKey VARCHAR(10) PRIMARY KEY, companynr INT NOT NULL, Photo VARBINARY(10) NULL)",
              "INSERT INTO tblDbx VALUES ('a/b', 3, 0x01)")
        ' The export reports failure instead of producing a dump without the binary file.
        Assert.False(RunEngine(New Export With {.Odbc = "ixtest", .ImpexName = Path.Combine(NewDir(), "db1.zip")}))
    End Sub

    <Fact>
    Public Sub ImportIntoMariaDb_OverwritesTheClientsRows()
        ' Row k1 belongs to company 3 and row k9 to company 4.
        Sql("DROP TABLE IF EXISTS tblA", "CREATE TABLE tblA (TheKey VARCHAR(36) PRIMARY KEY, mndnbr INT NOT NULL, Name VARCHAR(50) NULL, Photo LONGBLOB NULL)",
            "INSERT INTO tblA VALUES ('k1', 3, 'old', NULL), ('k9', 4, 'other', NULL)")
        Dim dir As String = NewDir()
        Dim task As New ImportTask(New Progress(Of ExpImpProgressInfo), SimpleLogger.Log) With {
            .Provider = ProviderName.Odbc, .ConnectionString = OdbcConnectionString, .DumpFilePath = WriteDumpZip(dir, NewExportArgs()),
            .TempDir = Path.Combine(dir, "imp"), .LoadType = LoadType.Overwrite, .Flavour = FlavourType.Obolus, .silent = True}
        ' Reading Result blocks until the import task has finished.
        Assert.True(task.StartImp().Result)
        ' Client 3's rows are replaced by the dump's, under new keys; client 4's row stays.
        Assert.Equal(2L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblA WHERE mndnbr = 3 AND TheKey NOT IN ('k1', 'k2')")))
        ' The delimiter-escaped name comes back as a|b, and the photo comes from k1.Photo.
        Assert.Equal(New Byte() {1, 2, 3, 4}, Sql("SELECT Photo FROM tblA WHERE Name = 'a|b'"))
        ' Row k2 had no binary file, so its Photo is NULL.
        Assert.Equal(DBNull.Value, Sql("SELECT Photo FROM tblA WHERE mndnbr = 3 AND Name IS NULL"))
        Assert.Equal("other", Sql("SELECT Name FROM tblA WHERE TheKey = 'k9'"))
    End Sub

End Class
