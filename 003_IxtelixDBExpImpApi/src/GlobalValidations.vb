''' <summary>
''' Checks and normalises the parsed Arguments for a database export or import, changing the same
''' args object as it goes. Validate runs the stages in a fixed order: fill defaults, check the
''' required options, set up the log file, check the archive path, test the connection, resolve the
''' table list against the schema, add or rewrite per-table WHERE filters, then run the per-flavour
''' validator. Every stage reports a problem through Utils.ShowError, which honours Silent, and
''' returns False, so the first failure stops the chain. The table stages run only after
''' CheckingConnection succeeds, because they read the schema over that connection. FlavourColumns
''' maps a flavour to the name of its partition column, and the two WHERE methods read it.
''' </summary>
Public Module GlobalValidations

    ''' <summary>
    ''' Stays Nothing until FlavourColumns is first read.
    ''' </summary>
    Private _flavourColumns As Dictionary(Of FlavourType, List(Of String))
    ''' <summary>
    ''' Built on first read and then cached for the life of the process, with no locking. Only four
    ''' flavours have entries, so indexing it with ReportServer or None throws KeyNotFoundException.
    ''' The callers index it only inside their Vastum case. Each list holds one column name, and
    ''' callers read Item(0).
    ''' </summary>
    Friend ReadOnly Property FlavourColumns As Dictionary(Of FlavourType, List(Of String))
        Get
            If _flavourColumns Is Nothing Then
                _flavourColumns = New Dictionary(Of FlavourType, List(Of String))
                _flavourColumns.Add(FlavourType.Obolus, New List(Of String)({"mndnbr"}))
                _flavourColumns.Add(FlavourType.Columna, New List(Of String)({"mndnbr"}))
                _flavourColumns.Add(FlavourType.Vastum, New List(Of String)({"companynr"}))
                _flavourColumns.Add(FlavourType.Sage50, New List(Of String)({"mndnbr"}))
            End If
            Return _flavourColumns
        End Get
    End Property


#Region "General"
    ''' <summary>
    ''' Returns True only when every stage passes. skipConnectionCheck skips the connection test,
    ''' the table resolution and the WHERE handling. skipSetLogSource leaves the log settings
    ''' untouched. The flavour validator and the dump header step run in every case.
    ''' </summary>
    Public Function Validate(ByVal args As Arguments, Optional ByVal skipConnectionCheck As Boolean = False, Optional ByVal skipSetLogSource As Boolean = False) As Boolean
        ' Reset at the start of every run, so nothing left from an earlier validation carries
        ' over.
        ArgumentsExtension.CloseLibrary = False
        ' Runs first so that an export without -impexname already has a generated archive path
        ' before the path checks below.
        AssignDefaultValues(args)

        If Not CheckMandatoryParameters(args) Then
            Return False
        End If

        ' The log is configured only when a path was given. CheckLogPath may turn a folder into a
        ' full file path, and that path is split into the directory and file name the logger uses.
        ' Any failure here is reported under -log and ends validation.
        If Not skipSetLogSource AndAlso Not String.IsNullOrWhiteSpace(args.Log) Then
            Try
                args.Log = CheckLogPath(args.Log, args.DbName)
                Utils.Log.Path = System.IO.Path.GetDirectoryName(args.Log)
                Utils.Log.FileName = System.IO.Path.GetFileName(args.Log)
                Utils.Log.DeleteLog()
            Catch ex As Exception
                Utils.ShowError(String.Format("{1}{0}{0}{2}", vbCrLf, "-log", ex.Message), args.Silent)
                Utils.Log.[Error](ex)
                Return False
            End Try
        End If

        ' After AssignDefaultValues an export always has a name here. An import with no name skips
        ' this block.
        If Not IsNothing(args.ImpexName) Then
            Try
                Select Case args.ProcessType
                    Case ImpExpProcess.[Export]
                        ' The order matters: ValidateFileNameMissing reads the last character,
                        ' which would throw on an empty string, so the emptiness check comes
                        ' first.
                        If Not ValidateIsEmpty(args.ImpexName, "-impexname", args.Silent) Then
                            Return False
                        End If
                        If Not ValidateFileNameMissing(args.ImpexName, "-impexname", args.Silent) Then
                            Return False
                        End If
                        ' When ContaintExtensionZip reports no zip extension, ".zip" is appended,
                        ' so "C:\out\db1" becomes "C:\out\db1.zip" before the file and folder
                        ' checks.
                        args.ImpexName = ValidateContaintExtensionZip(args.ImpexName)
                        If Not ValidateExistFile(args.ImpexName, args.Silent) Then
                            Return False
                        End If
                    Case ImpExpProcess.Import
                        If Not ExistFile(args.ImpexName) Then
                            Utils.ShowError(String.Format("{1}{0}-impexname : {2}", vbCrLf, GlobalStrings.FileDoesNotExist, args.ImpexName), args.Silent)
                            Return False
                        End If
                End Select
            Catch ex As Exception
                Utils.Log.[Error](ex)
                Utils.ShowError(String.Format("{1}{0}-impexname{0}{0}{2}", vbCrLf, GlobalStrings.FileNameToBeExportedIsMissing, ex.Message), args.Silent)
                Return False
            End Try
        End If

        ' Besides testing the connection, this fills Server and DbName from the open connection
        ' when ODBC is used.
        If Not skipConnectionCheck AndAlso Not CheckingConnection(args) Then
            Return False
        End If

        If Not skipConnectionCheck Then
            If args.ProcessType.Equals(ImpExpProcess.[Export]) Then
                If Not ValidateTablesExport(args) Then Return False
                AddWhereBasedOnFlavour(args)
            ElseIf args.ProcessType.Equals(ImpExpProcess.Import) Then
                ' An import with no table list takes its tables from the table info file read out
                ' of the archive.
                If (args.TblNamesList.Count = 0) Then
                    args.TblNamesList = ReadTableInfoFileFromZip(args.ImpexName)
                End If
                ' ReplaceWhereBasedOnFlavour needs the ColumnInfos that ValidateTablesImport
                ' fills, so the order of these two calls matters.
                If Not ValidateTablesImport(args) Then Return False
                ReplaceWhereBasedOnFlavour(args)
            End If
        End If

        ' CheckMandatoryParameters has already rejected None and undefined values. Case Else is
        ' therefore reached only by a defined flavour that has no branch here.
        Select Case args.Flavour
            Case FlavourType.Obolus
                If Not ObolusValidations.ObolusValidation(args) Then Return False
            Case FlavourType.Columna
                If Not ColumnaValidations.ColumnaValidation(args) Then Return False
            Case FlavourType.Vastum
                If Not VastumValidations.VastumValidation(args) Then Return False
            Case FlavourType.Sage50
                If Not Sage50Validation(args) Then Return False
            Case FlavourType.ReportServer
                If Not ReportServerValidations.ReportServerValidation(args) Then Return False
            Case Else
                Utils.ShowError(String.Format("{1}{0}Argument {2} : {3}", vbCrLf, GlobalStrings.EnterAValidNumber, "-flavour", CInt(args.Flavour)), args.Silent)
                Return False
        End Select

        ' Only an export gets a header built here, and only when none is set yet.
        If (args.ProcessType = ImpExpProcess.Export AndAlso args.DumpHeader Is Nothing) Then
            args.DumpHeader = args.CreateDumpHeader()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Acts only on Overwrite imports of the Vastum flavour. It points each table that has the
    ''' partition column at the target number in MndNbr: it sets the WHERE and sets ReplaceValueWith
    ''' so the imported rows carry that number. Tables without the column are dropped. For example,
    ''' header CompanyNr 5 with MndNbr 7 gives Where "[companynr] = 7" and ReplaceValueWith "7".
    ''' DumpHeader must be set before this runs for Vastum.
    ''' </summary>
    Friend Sub ReplaceWhereBasedOnFlavour(ByVal args As Arguments)
        If args.LoadType = LoadType.Overwrite Then
            ' Removals are collected here and applied after the loop, so the list being iterated
            ' is not changed mid-loop.
            Dim tableInfoCollectionToRemove As New List(Of TableInfo)
            For Each tbl In args.TblNamesList
                Select Case args.Flavour
                    Case FlavourType.Vastum
                        ' These Return statements leave the whole sub at once. A header number of
                        ' 0, or one equal to the target, therefore leaves every table unfiltered
                        ' and removes nothing.
                        If (args.DumpHeader.CompanyNr = 0) Then Return
                        If (args.DumpHeader.CompanyNr = args.MndNbr) Then Return

                        ' Looked up by column name in the ColumnInfos that ValidateTablesImport
                        ' filled from the schema.
                        Dim colInfo As ColumnInfo = tbl.ColumnInfos.Find(FlavourColumns(args.Flavour).Item(0))

                        If (colInfo IsNot Nothing) Then
                            tbl.Where = String.Format("[{0}] = {1}", colInfo.ColName, args.MndNbr)
                            colInfo.ReplaceValueWith = args.MndNbr.ToString
                        Else
                            tableInfoCollectionToRemove.Add(tbl)
                        End If
                End Select
            Next

            If tableInfoCollectionToRemove.Count <> 0 Then
                For Each item In tableInfoCollectionToRemove
                    args.TblNamesList.Remove(item)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only on exports of the Vastum flavour with a non-zero MndNbr. Tables that have the
    ''' partition column get "[companynr] = N", and any existing filter is ANDed on. Tables without
    ''' the column become candidates for removal, but a candidate is kept when a foreign key links
    ''' it, on either side, to a filtered table. Kept candidates carry no filter. With MndNbr 0 the
    ''' Return inside the loop leaves every table as it was.
    ''' </summary>
    Friend Sub AddWhereBasedOnFlavour(ByVal args As Arguments)
        Dim tableInfoCollectionWithdate As New List(Of TableInfo)
        Dim tableInfoCollectionToRemove As New List(Of TableInfo)

        ' Built before the loop even when the flavour needs no foreign-key lookup. It is used only
        ' for GetForeignKeys below.
        Dim dbInfo As New Ixtelix.Data.Info.DatabaseInfo(args.Provider, args.ConnectionString, True, False)

        For Each tbl In args.TblNamesList
            Dim where As String = ""
            Select Case args.Flavour
                Case FlavourType.Vastum
                    If (args.MndNbr = 0) Then Return

                    Dim colInfo As ColumnInfo = tbl.ColumnInfos.Find(FlavourColumns(args.Flavour).Item(0))

                    If (colInfo IsNot Nothing) Then
                        where &= String.Format("[{0}] = {1}", colInfo.ColName, args.MndNbr)
                        tableInfoCollectionWithdate.Add(tbl)
                    Else
                        tableInfoCollectionToRemove.Add(tbl)
                    End If
            End Select
            ' Only tables that got a partition filter reach here. The earlier filter is wrapped in
            ' parentheses, so an OR inside it cannot widen the partition condition. For example,
            ' MndNbr 3 with Where "Year > 2000" gives "[companynr] = 3 AND (Year > 2000)".
            If (Not String.IsNullOrWhiteSpace(where)) Then
                If (Not String.IsNullOrWhiteSpace(tbl.Where)) Then
                    where &= String.Format(" AND ({0})", tbl.Where)
                End If
                tbl.Where = where
            End If
        Next
        ' The foreign-key pass runs only when some table lacks the partition column.
        If tableInfoCollectionToRemove.Count <> 0 Then

            For Each tbl As TableInfo In tableInfoCollectionWithdate
                ' For each filtered table, a candidate named as either the referencing or the
                ' referenced table of one of its keys is taken off the removal list. Each match
                ' removes one entry, found through First.
                Dim shemas As Collections.ObjectModel.ReadOnlyCollection(Of Data.Info.ForeignKey) = dbInfo.GetForeignKeys(tbl.TableName)
                For Each shema As Data.Info.ForeignKey In shemas
                    If tableInfoCollectionToRemove.Any(Function(s) s.TableName = shema.FKTableName) Then
                        'Admin tables will be removed from data to export, if the table from where is depending has any data
                        tableInfoCollectionToRemove.Remove(tableInfoCollectionToRemove.Where(Function(s) s.TableName = shema.FKTableName).First)
                    End If

                    If tableInfoCollectionToRemove.Any(Function(s) s.TableName = shema.PKTableName) Then
                        'Admin tables will be removed from data to export, if the table from where is depending has any data
                        tableInfoCollectionToRemove.Remove(tableInfoCollectionToRemove.Where(Function(s) s.TableName = shema.PKTableName).First)
                    End If
                Next
            Next
        End If
        ' Whatever is still a candidate after the foreign-key pass is dropped from the export.
        If tableInfoCollectionToRemove.Count <> 0 Then
            For Each item In tableInfoCollectionToRemove
                args.TblNamesList.Remove(item)
            Next
        End If
    End Sub

#End Region

#Region "Properties Validations"

    ''' <summary>
    ''' Nothing, empty and whitespace-only values all count as empty. The error names argName so the
    ''' user sees which option was blank.
    ''' </summary>
    Public Function ValidateIsEmpty(ByVal value As String, ByVal argName As String, ByVal silent As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Utils.ShowError(String.Format("{1}{0}Argument {2}", vbCrLf, GlobalStrings.ArgumentIsNullOrEmpty, argName), silent)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Creates the IxtelixLogFile folder under the temp path first, then returns a generated file
    ''' name inside it.
    ''' </summary>
    Private Function DefaultValueIfNotExist(ByVal dbName As String) As String
        CreateDirectory($"{GetTempPath()}IxtelixLogFile")
        Return $"{GetTempPath()}IxtelixLogFile\{CreateLogFileName(dbName)}"
    End Function
    ''' <summary>
    ''' The base name gets the database name as a suffix when one is given, for example
    ''' "LogDBExpImp_Sales". The final name then comes from SimpleLoggerBase.CreateFileName.
    ''' </summary>
    Private Function CreateLogFileName(ByVal dbName As String) As String
        Dim res As String = "LogDBExpImp"

        If Not String.IsNullOrWhiteSpace(dbName) Then
            res &= "_" & dbName
        End If

        Return Ixtelix.Core.Logging.SimpleLoggerBase.CreateFileName(res, False, False)
    End Function

    ''' <summary>
    ''' Handles four cases. A blank value gives the default temp path. A value ending in ".txt" or
    ''' ".log" is used as it is, after its folder is created. Anything else is treated as a folder,
    ''' and a generated file name is appended without creating that folder. The extension test is
    ''' case-sensitive, so "run.LOG" is treated as a folder.
    ''' </summary>
    Friend Function CheckLogPath(ByVal value As String, ByVal dbName As String) As String
        Dim result As String
        If String.IsNullOrWhiteSpace(value) Then
            result = DefaultValueIfNotExist(dbName)
        ElseIf value.EndsWith(".txt") Then
            CreateDirectory(System.IO.Path.GetDirectoryName(value))

            result = value
        ElseIf value.EndsWith(".log") Then
            CreateDirectory(System.IO.Path.GetDirectoryName(value))

            result = value
        Else
            result = IO.Path.Combine(value, CreateLogFileName(dbName))
        End If

        Return result
    End Function

    ''' <summary>
    ''' An empty table list passes with no checks. Otherwise each listed table must exist, and its
    ''' ColumnInfos are filled from the schema. Missing tables are dropped silently in silent mode,
    ''' or after the user agrees when interactive. If the user declines, validation fails. The list
    ''' is then replaced by its optimised form.
    ''' </summary>
    Private Function ValidateTablesImport(ByVal args As Arguments) As Boolean
        Try
            Dim tableNonExist As New List(Of String)
            If args.TblNamesList.Count <> 0 Then
                For i As Integer = 0 To args.TblNamesList.Count - 1
                    Dim tblName As String = args.TblNamesList.Item(i).TableName
                    If ReadInformationSchema.ExistTable(tblName).Equals(False) Then
                        tableNonExist.Add(args.TblNamesList.Item(i).TableName)
                    Else
                        Dim columns = ReadInformationSchema.GetTableColumns(tblName)
                        For Each col In columns
                            ' The second argument of each ColumnInfo is Nothing. Only the column
                            ' names matter to the WHERE methods above.
                            args.TblNamesList.Item(i).ColumnInfos.Add(New ColumnInfo(col.ColumnName, Nothing))
                        Next
                    End If
                Next
                If tableNonExist.Count <> 0 Then
                    If args.Silent Then
                        For Each table In tableNonExist
                            args.TblNamesList.Remove(args.TblNamesList.Find(table))
                        Next
                    ElseIf AskSkipNonExistentTables(tableNonExist) Then
                        For Each table In tableNonExist
                            args.TblNamesList.Remove(args.TblNamesList.Find(table))
                        Next
                    Else
                        Return False
                    End If
                End If
                ' The optimised result is taken before Clear and then copied back in, so args
                ' keeps the same collection object.
                Dim tblNamesListOptimized = args.TblNamesList.OptimizeTableInfoCollection
                args.TblNamesList.Clear()
                args.TblNamesList.AddRange(tblNamesListOptimized)
            End If
        Catch ex As Exception
            Utils.Log.[Error](ex)
            Utils.ShowError($"Validating Tables{vbCrLf}{vbCrLf}" & ex.Message, args.Silent)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Differs from the import check only when no tables are given. In that case every table in the
    ''' database is listed with its columns, with no existence check and no prompt.
    ''' </summary>
    Private Function ValidateTablesExport(ByVal args As Arguments) As Boolean
        Try
            Dim tableNonExist As New List(Of String)
            If args.TblNamesList.Count = 0 Then
                ' Replaces the empty list with a new collection built from the schema.
                args.TblNamesList = ReadInformationSchema.GetListTablesOfDatabase()
                For Each tbl In args.TblNamesList
                    Dim columns = ReadInformationSchema.GetTableColumns(tbl.TableName)
                    For Each col In columns
                        tbl.ColumnInfos.Add(New ColumnInfo(col.ColumnName, Nothing))
                    Next
                Next
                Dim tblNamesListOptimized = args.TblNamesList.OptimizeTableInfoCollection
                args.TblNamesList.Clear()
                args.TblNamesList.AddRange(tblNamesListOptimized)

                Return True
            End If
            For i As Integer = 0 To args.TblNamesList.Count - 1
                Dim tblName As String = args.TblNamesList.Item(i).TableName
                If ReadInformationSchema.ExistTable(tblName).Equals(False) Then
                    tableNonExist.Add(args.TblNamesList.Item(i).TableName)
                Else
                    Dim columns = ReadInformationSchema.GetTableColumns(tblName)
                    For Each col In columns
                        args.TblNamesList.Item(i).ColumnInfos.Add(New ColumnInfo(col.ColumnName, Nothing))
                    Next
                End If
            Next
            If tableNonExist.Count <> 0 Then
                If args.Silent Then
                    For Each table In tableNonExist
                        args.TblNamesList.Remove(args.TblNamesList.Find(table))
                    Next
                ElseIf AskSkipNonExistentTables(tableNonExist) Then
                    For Each table In tableNonExist
                        args.TblNamesList.Remove(args.TblNamesList.Find(table))
                    Next
                Else
                    Return False
                End If
            End If
            Dim optimizeCollection = TableInfoExtensions.OptimizeTableInfoCollection(args.TblNamesList)
            args.TblNamesList.Clear()
            args.TblNamesList.AddRange(optimizeCollection)
        Catch ex As Exception
            Utils.Log.[Error](ex)
            Utils.ShowError($"Validating Tables{vbCrLf}{vbCrLf}" & ex.Message, args.Silent)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Asks whether to go on without the missing tables (Yes). A method of its own, so the table
    ''' checks themselves need no WPF (Mono compiles a method with a MessageBox only with WPF).
    ''' </summary>
    Private Function AskSkipNonExistentTables(ByVal tableNonExist As List(Of String)) As Boolean
        ' Returns True only when the user chooses Yes.
        Return System.Windows.MessageBox.Show($"The following tables do not exist in the database: {vbCrLf}{vbCrLf}" & $"{Utils.ConvertListToString(tableNonExist, vbCrLf)}{vbCrLf}{vbCrLf}" & "Would you like to skip them and continue the process?", "Non Existent Tables Warning", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Error) = System.Windows.MessageBoxResult.Yes
    End Function

    ''' <summary>
    ''' Only exports get a generated archive name: the exe folder, the database name and a
    ''' timestamp, as in "&lt;exe folder&gt;\Sales_&lt;timestamp&gt;.zip". Blank ZipDir and RptDir
    ''' become "", so later code never sees Nothing.
    ''' </summary>
    Private Sub AssignDefaultValues(ByVal args As Arguments)
        If String.IsNullOrWhiteSpace(args.ImpexName) Then
            If args.ProcessType.Equals(ImpExpProcess.[Export]) Then
                args.ImpexName = $"{GetExePath()}\{args.DbName}_{Utils.GetTimestamp()}.zip"
            End If
        End If
        If String.IsNullOrWhiteSpace(args.ZipDir) Then
            args.ZipDir = ""
        End If
        If String.IsNullOrWhiteSpace(args.RptDir) Then
            args.RptDir = ""
        End If
    End Sub

    ''' <summary>
    ''' Checks the options in a fixed order and reports only the first problem found. For each enum,
    ''' None means the option is missing, and a number outside the enum means it is incorrect.
    ''' Imports also need a LoadType. ODBC connections need a DSN, and Manual connections need a
    ''' server and a database name. Any other ConnType passes with no extra checks.
    ''' </summary>
    Friend Function CheckMandatoryParameters(ByVal args As Arguments) As Boolean
        If Not [Enum].IsDefined(GetType(ImpExpProcess), args.ProcessType) Then
            Utils.ShowError(String.Format("{1}{0}dataflow direction : {2}", vbCrLf, GlobalStrings.IncorrectArgument, args.ProcessType), args.Silent)
            Return False
        ElseIf args.Flavour.Equals(FlavourType.None) Then
            InformParameterMissing("-flavour", args.Silent)
            Return False
        ElseIf Not [Enum].IsDefined(GetType(FlavourType), args.Flavour) Then
            Utils.ShowError(String.Format("{1}{0}{2} : {3}", vbCrLf, GlobalStrings.IncorrectArgument, "-flavour", args.Flavour), args.Silent)
            Return False
        ElseIf args.DbType.Equals(DataBaseType.None) Then
            InformParameterMissing("-dbtype", args.Silent)
            Return False
        ElseIf Not [Enum].IsDefined(GetType(DataBaseType), args.DbType) Then
            Utils.ShowError(String.Format("{1}{0}{2} : {3}", vbCrLf, GlobalStrings.IncorrectArgument, "-dbtype", args.DbType), args.Silent)
            Return False
        ElseIf args.Conn.Equals(ConnType.None) Then
            InformParameterMissing("-conn", args.Silent)
            Return False
        ElseIf Not [Enum].IsDefined(GetType(ConnType), args.Conn) Then
            Utils.ShowError(String.Format("{1}{0}-conn : {2}", vbCrLf, GlobalStrings.IncorrectArgument, args.Conn), args.Silent)
            Return False
        ElseIf String.IsNullOrWhiteSpace(args.Login) Then
            InformParameterMissing("-login", args.Silent)
            Return False
        ElseIf String.IsNullOrWhiteSpace(args.Pw) Then
            InformParameterMissing("-pw", args.Silent)
            Return False
        End If
        If args.ProcessType.Equals(ImpExpProcess.Import) Then
            If args.LoadType.Equals(LoadType.None) Then
                InformParameterMissing("-loadtype", args.Silent)
                Return False
            ElseIf Not [Enum].IsDefined(GetType(LoadType), args.LoadType) Then
                Utils.ShowError(String.Format("{1}{0}{2} : {3}", vbCrLf, GlobalStrings.IncorrectArgument, "-loadtype", args.LoadType), args.Silent)
                Return False
            End If
        End If
        Select Case args.Conn
            Case ConnType.ODBC
                If String.IsNullOrWhiteSpace(args.Odbc) Then
                    InformParameterMissing("-odbc", args.Silent)
                    Return False
                End If
            Case ConnType.Manual
                If String.IsNullOrWhiteSpace(args.Server) Then
                    InformParameterMissing("-server", args.Silent)
                    Return False
                End If
                If String.IsNullOrWhiteSpace(args.DbName) Then
                    InformParameterMissing("-dbname", args.Silent)
                    Return False
                End If
        End Select

        Return True
    End Function

    Private Function ValidateContaintExtensionZip(ByVal value As String) As String
        If Not ContaintExtensionZip(value) Then
            value = value + ".zip"
        End If
        Return value
    End Function

    ''' <summary>
    ''' Rejects a path that ends in "/" or "\", or that names an existing directory, because an
    ''' export needs a file name. The value must not be empty, since Last throws on an empty string.
    ''' </summary>
    Private Function ValidateFileNameMissing(ByVal value As String, ByVal argName As String, ByVal silent As Boolean) As Boolean
        Dim lastChar As Integer = Asc(value.Last)
        Dim lastCharSlash As Integer = Asc("/")
        Dim lastCharlBackSlash As Integer = Asc("\")
        If lastChar.Equals(lastCharSlash) Or lastChar.Equals(lastCharlBackSlash) Then
            Utils.ShowError(String.Format("{1}{0}{2} : {3}", vbCrLf, GlobalStrings.FileNameToBeExportedIsMissing, argName, value), silent)
            Return False
        End If
        If ExistDirectory(value) Then
            Utils.ShowError(String.Format("{1}{0}{2} : {3}", vbCrLf, GlobalStrings.FileNameToBeExportedIsMissing, argName, value), silent)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' When the target folder exists, the result is whatever DeleteFileIfExist returns, so an
    ''' existing archive of that name is removed. A missing folder is created in silent mode. When
    ''' interactive, a missing folder is reported as an error instead.
    ''' </summary>
    Private Function ValidateExistFile(ByVal value As String, ByVal silent As Boolean) As Boolean
        Dim directory As String = GetFullNameOfDirectory(value)
        If ExistDirectory(directory) Then
            If DeleteFileIfExist(value, silent) Then
                Return True
            Else
                Return False
            End If
        Else
            If silent Then
                System.IO.Directory.CreateDirectory(directory)
            Else
                Utils.ShowError(String.Format("{1}{0}-impexname : {2}", vbCrLf, GlobalStrings.DirectoryDoesNotExist, directory), silent)
                Return False
            End If
            Return True
        End If
    End Function
    Private Sub InformParameterMissing(ByVal parameter As String, ByVal silent As Boolean)
        Utils.ShowError(String.Format("{1}{0}{2}", vbCrLf, GlobalStrings.TheFollowingParametersAreMissing, parameter), silent)
    End Sub

#End Region

    ''' <summary>
    ''' Always passes. It clears BabDir, MndNbr, Buyr and RptDir, so those options have no effect
    ''' for this flavour. Because MndNbr becomes 0, neither WHERE method filters anything
    ''' afterwards.
    ''' </summary>
    Private Function Sage50Validation(ByVal args As Arguments) As Boolean
        If Not String.IsNullOrWhiteSpace(args.BabDir) Then args.BabDir = ""
        If args.MndNbr <> 0 Then args.MndNbr = 0
        If args.Buyr <> 0 Then args.Buyr = 0
        If Not String.IsNullOrWhiteSpace(args.RptDir) Then
            args.RptDir = ""
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds a connection string from ConnType and opens a test connection. ODBC uses a DSN
    ''' string. A Manual import into MSSqlServer first probes a plain server string and, if that
    ''' probe succeeds, adds a 600-second timeout. Every other Manual case uses an ODBC driver
    ''' string. Any other ConnType leaves strConn empty.
    ''' </summary>
    Private Function CheckingConnection(ByVal args As Arguments) As Boolean

        Dim strConn As String = ""
        Select Case args.Conn
            Case ConnType.ODBC
                strConn = $"Dsn={args.Odbc};Uid={args.Login};Pwd={args.Pw};"
            Case ConnType.Manual
                If args.ProcessType = ImpExpProcess.Import AndAlso args.DbType = DataBaseType.MSSqlServer Then
                    strConn = $"Server={args.Server};"
                    strConn &= $"DataBase={args.DbName};"
                    strConn &= $"Uid={args.Login};"
                    strConn &= $"Pwd={args.Pw};"

                    Try
                        ' This probe runs before RebootInstance below. A failed probe ends the
                        ' check before the timeout is added.
                        Dim manager = SingletonPattern.GetInstance(strConn, args)
                        If Not manager.TryOpenConnection() Then
                            Utils.ShowError($"{GlobalStrings.NotConnectedTheDatabaseCheckTheFollowingSettings}{vbCrLf}{vbCrLf}-server : {args.Server}{vbCrLf}-dbname : {args.DbName}{vbCrLf}-login : {args.Login}{vbCrLf}-pw : {If(String.IsNullOrEmpty(args.Pw), "", "****")}{vbCrLf}", args.Silent)
                            Return False
                        Else
                            SingletonPattern.GetInstance.Rollback()
                        End If
                    Catch ex As Exception
                        Utils.ShowError($"{GlobalStrings.NotConnectedTheDatabaseCheckTheFollowingSettings}{vbCrLf}{vbCrLf}-server : {args.Server}{vbCrLf}-dbname : {args.DbName}{vbCrLf}-login : {args.Login}{vbCrLf}-pw : {If(String.IsNullOrEmpty(args.Pw), "", "****")}{vbCrLf}", args.Silent)
                        Return False
                    End Try

                    ' The timeout is appended only after a successful probe, so the probe itself
                    ' ran without it.
                    strConn &= "Connection Timeout=600;"
                Else
                    strConn = "Driver={SQL Server};"
                    strConn &= $"Server={args.Server};"
                    strConn &= $"DataBase={args.DbName};"
                    strConn &= $"Uid={args.Login};"
                    strConn &= $"Pwd={args.Pw};"
                End If
        End Select

        Console.WriteLine("Checking Connection...")
        ' Rebooted before GetInstance, so the connection checked here is the one built from the
        ' final strConn. The password is shown as "****" in errors whenever it is non-empty.
        SingletonPattern.RebootInstance()
        Try
            Dim manager = SingletonPattern.GetInstance(strConn, args)
            If Not manager.TryOpenConnection() Then
                Select Case args.Conn
                    Case ConnType.ODBC
                        Utils.ShowError($"{GlobalStrings.NotConnectedTheDatabaseCheckTheFollowingSettings}{vbCrLf}{vbCrLf}-odbc : {args.Odbc}{vbCrLf}-login : {args.Login}{vbCrLf}-pw : {If(String.IsNullOrEmpty(args.Pw), "", "****")}{vbCrLf}", args.Silent)
                    Case ConnType.Manual
                        Utils.ShowError($"{GlobalStrings.NotConnectedTheDatabaseCheckTheFollowingSettings}{vbCrLf}{vbCrLf}-server : {args.Server}{vbCrLf}-dbname : {args.DbName}{vbCrLf}-login : {args.Login}{vbCrLf}-pw : {If(String.IsNullOrEmpty(args.Pw), "", "****")}{vbCrLf}", args.Silent)
                End Select
                Return False
            End If

        Catch ex As System.Data.Common.DbException
            Utils.ShowError($"The connection to the database threw the following error:{vbCrLf}{vbCrLf}{ex.Message}{vbCrLf}", args.Silent)
            Return False
        Catch ex As Exception
            Utils.ShowError($"Checking Connection - Error: {ex.Message}", args.Silent)
            Return False
        End Try
        Console.WriteLine("Successfull connection...")
        ' An ODBC DSN gives no server or database name in args, so both are read back from the
        ' open connection for the later steps.
        If args.Conn = ConnType.ODBC Then
            args.Server = SingletonPattern.GetInstance.GetServer()
            args.DbName = SingletonPattern.GetInstance.GetDBName()
        End If
        Return True
    End Function
End Module
