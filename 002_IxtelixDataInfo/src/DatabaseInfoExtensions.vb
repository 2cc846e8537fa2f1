Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Extension helpers for schema metadata and for a database's side files. They build name arrays
''' and run case-insensitive lookups over read-only collections of columns, tables, views and
''' primary keys. They write a DatabaseInfo's foreign keys to a pipe-delimited file under the common
''' application data folder and read them back by property name. For Anywhere databases only, they
''' copy the database and log file into a sibling _Bak folder that can later be restored or
''' discarded. Saving and loading both build the file path with GetForeignKeysFilePath, so they use
''' the same file. GetDBAppInfo reads the DataSourceInformation collection through
''' GetSchemaCollection, which builds its own result when an ODBC connection throws for a schema
''' collection.
''' </summary>
Public Module DatabaseInfoExtensions

#Region " Elements "


#Region " Table & View "

#End Region


#End Region


    ''' <summary>
    ''' Collects the ColumnName of each primary key in collection order; duplicates are kept, a null
    ''' list throws and an empty list gives an empty array rather than Nothing.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ToPkColArray(ByVal pkList As ReadOnlyCollection(Of PrimaryKey)) _
        As String()

        If pkList Is Nothing Then _
            Throw New ArgumentNullException(NameOf(pkList))

        If pkList.Count() = 0 Then Return {}

        Dim pkcList As New List(Of String)
        For Each pk As PrimaryKey In pkList
            pkcList.Add(pk.ColumnName)
        Next

        Return pkcList.ToArray
    End Function

    ''' <summary>
    ''' Same projection as ToPkColArray but for schema columns: one ColumnName per entry, in order,
    ''' with an empty array for an empty list.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ToColNameArray(ByVal colList As ReadOnlyCollection(Of ShemaColumn)) _
        As String()

        If colList Is Nothing Then _
            Throw New ArgumentNullException(NameOf(colList))

        If colList.Count() = 0 Then Return {}

        Dim colNameList As New List(Of String)
        For Each col As ShemaColumn In colList
            colNameList.Add(col.ColumnName)
        Next

        Return colNameList.ToArray
    End Function

    ''' <summary>
    ''' Looks up a column by both table and column name, ignoring case under the current culture,
    ''' and returns the first match. An empty list, or a blank table or column name, gives Nothing
    ''' instead of throwing; only a null list throws.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function Find(ByVal colList As ReadOnlyCollection(Of ShemaColumn),
                         ByVal tableName As String,
                         ByVal columnName As String) As ShemaColumn

        If colList Is Nothing Then _
            Throw New ArgumentNullException(NameOf(colList))


        If colList.Count() = 0 Then Return Nothing

        If String.IsNullOrWhiteSpace(tableName) Then _
            Return Nothing

        If String.IsNullOrWhiteSpace(columnName) Then _
            Return Nothing

        ' Both names must match; for example, table "orders" and column "ID" find an entry stored
        ' as Orders / id.
        Return (From itm As ShemaColumn In colList
                                  Where
                                      String.Equals(itm.TableName, tableName, StringComparison.CurrentCultureIgnoreCase) AndAlso
                                      String.Equals(itm.ColumnName, columnName, StringComparison.CurrentCultureIgnoreCase)
                                Select itm).FirstOrDefault
    End Function

    ''' <summary>
    ''' Table counterpart of the column Find: first table whose Name matches case-insensitively, or
    ''' Nothing for an empty list or blank name.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function Find(ByVal tblList As ReadOnlyCollection(Of ShemaTable),
                         ByVal tableName As String) As ShemaTable

        If tblList Is Nothing Then _
            Throw New ArgumentNullException(NameOf(tblList))


        If tblList.Count() = 0 Then Return Nothing

        If String.IsNullOrWhiteSpace(tableName) Then _
            Return Nothing

        Return (From itm As ShemaTable In tblList
                                 Where
                                    String.Equals(itm.Name, tableName, StringComparison.CurrentCultureIgnoreCase)
                            Select itm).FirstOrDefault
    End Function

    ''' <summary>
    ''' Projects each table's Name in collection order; this one is Friend, so callers outside the
    ''' assembly cannot reach it.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Friend Function ToTableNameArray(ByVal tblList As ReadOnlyCollection(Of ShemaTable)) _
        As String()

        If tblList Is Nothing Then _
            Throw New ArgumentNullException(NameOf(tblList))

        If tblList.Count() = 0 Then Return {}

        Dim tblNameList As New List(Of String)
        For Each tbl As ShemaTable In tblList
            tblNameList.Add(tbl.Name)
        Next

        Return tblNameList.ToArray
    End Function

    ''' <summary>
    ''' View counterpart of ToTableNameArray, with the same null and empty handling.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Friend Function ToViewNameArray(ByVal vwList As ReadOnlyCollection(Of ShemaView)) _
        As String()

        If vwList Is Nothing Then _
            Throw New ArgumentNullException(NameOf(vwList))

        If vwList.Count() = 0 Then Return {}

        Dim viewNameList As New List(Of String)
        For Each view As ShemaView In vwList
            viewNameList.Add(view.Name)
        Next

        Return viewNameList.ToArray
    End Function

#Region " CommonApplicationData"

    ''' <summary>
    ''' Returns CommonApplicationData\Ixtelix\Tools\DBInfo and creates the folder on each call where
    ''' it is missing, so callers can write into the returned path straight away.
    ''' </summary>
    Public Function GetCommonAppDataPath() As String
        Dim commonAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        commonAppData = Path.Combine(commonAppData, "Ixtelix", "Tools", "DBInfo")

        If Not Directory.Exists(commonAppData) Then
            Directory.CreateDirectory(commonAppData)
        End If

        Return commonAppData

        '<fertig>
    End Function

#End Region

#Region " Foreign Keys "

#Region " Local"

    ''' <summary>
    ''' Builds the per-database file name from the app type, server and database name, so different
    ''' servers or databases never share one file.
    ''' </summary>
    Private Function GetForeignKeysFilePath(ByVal dbInfo As DatabaseInfo) _
        As String

        If dbInfo Is Nothing Then _
            Throw New ArgumentNullException(NameOf(dbInfo))

        Dim fileName As New StringBuilder
        ' Any type other than Anywhere, Unknown included, gets the SQL_ prefix.
        If dbInfo.DBAppType = DBAppType.Anywhere Then
            fileName.Append("ANY_")
        Else
            fileName.Append("SQL_")
        End If

        ' Blank parts are left out together with their separator. Server SRV1, database Sales and
        ' type Anywhere give ANY_SRV1_Sales_ForeignKeys.save. A non-Anywhere type with both parts
        ' blank gives SQL_ForeignKeys.save.
        If Not String.IsNullOrWhiteSpace(dbInfo.DBServerName) Then
            fileName.Append(dbInfo.DBServerName)
            fileName.Append("_")
        End If
        If Not String.IsNullOrWhiteSpace(dbInfo.DBName) Then
            fileName.Append(dbInfo.DBName)
            fileName.Append("_")
        End If

        fileName.Append("ForeignKeys.save")

        Return Path.Combine(GetCommonAppDataPath(), fileName.ToString)

        '<fertig>
    End Function

#End Region

#Region " Save "

    ''' <summary>
    ''' Writes dbInfo.ForeignKeys to the per-database file, replacing any earlier content;
    ''' LoadForeignKeys reads the same path back.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub SaveForeignKeys(ByVal dbInfo As DatabaseInfo)

        If dbInfo Is Nothing Then _
            Throw New ArgumentNullException(NameOf(dbInfo))

        SaveForeignKeys(dbInfo,
                        GetForeignKeysFilePath(dbInfo))


        '<fertig>
    End Sub

    ''' <summary>
    ''' Writes a header line of property names, then one line per foreign key. Both use the same
    ''' descriptor collection, so header and value columns line up.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Private Sub SaveForeignKeys(ByVal dbInfo As DatabaseInfo,
                                ByVal filePath As String)

        If dbInfo Is Nothing Then _
            Throw New ArgumentNullException(NameOf(dbInfo))

        If String.IsNullOrWhiteSpace(filePath) Then _
            Throw New ArgumentNullException(NameOf(filePath))

        ' Creates the target folder if it is missing and checks it again, so a folder that still
        ' does not exist fails with a clear message before the writer opens.
        Dim fileDir As String = Path.GetDirectoryName(filePath)
        If Not Directory.Exists(fileDir) Then
            Directory.CreateDirectory(fileDir)

            If Not Directory.Exists(fileDir) Then _
                Throw New InvalidOperationException($"Pfad zum speicherort ""{fileDir}"" ist nicht vorhanden")
        End If

        ' Append is False, so an existing file is overwritten rather than extended.
        Using sw As New StreamWriter(filePath, False, Encoding.UTF8)

            Dim prps As PropertyDescriptorCollection =
                TypeDescriptor.GetProperties(GetType(ForeignKey))

            Dim header As New StringBuilder()
            ' Only writable properties are saved, because the loader restores values through
            ' SetValue and read-only ones could not be set back.
            For Each prp As PropertyDescriptor In prps
                If Not prp.IsReadOnly Then
                    If header.Length > 0 Then
                        header.Append("|"c)
                    End If
                    header.Append(prp.Name)
                End If
            Next

            sw.WriteLine(header.ToString)
            For Each fk As ForeignKey In dbInfo.ForeignKeys
                sw.WriteLine(CreateRow(fk, prps))
            Next

            sw.Flush()
        End Using

        '<fertig>
    End Sub

    ''' <summary>
    ''' Joins the writable property values of one foreign key with the pipe character, in descriptor
    ''' order, so it matches the header line SaveForeignKeys wrote.
    ''' </summary>
    Private Function CreateRow(ByVal foreignKey As ForeignKey,
                               ByVal prps As PropertyDescriptorCollection) As String

        If foreignKey Is Nothing Then _
            Throw New ArgumentNullException(NameOf(foreignKey))

        If prps Is Nothing Then _
            Throw New ArgumentNullException(NameOf(prps))

        ' With no descriptors there is nothing to write, so the row is an empty string.
        If prps.Count() = 0 Then Return ""

        Dim row As New StringBuilder()
        For Each prp As PropertyDescriptor In prps
            If Not prp.IsReadOnly Then
                If row.Length > 0 Then
                    row.Append("|"c)
                End If
                ' Booleans are written as integers. In Visual Basic CInt(True) is -1 and
                ' CInt(False) is 0, and CreateForeignKeyObj turns them back with CBool, where "-1"
                ' gives True and "0" gives False.
                If prp.PropertyType Is GetType(Boolean) Then
                    row.Append(CInt(prp.GetValue(foreignKey)))
                Else
                    ' Other values go through StringBuilder.Append(Object), so a Nothing value
                    ' leaves an empty field between its separators.
                    row.Append(prp.GetValue(foreignKey))
                End If
            End If
        Next

        Return row.ToString

        '<fertig>
    End Function

#End Region

#Region " Load"

    ''' <summary>
    ''' Returns Nothing when no file exists for this database and leaves dbInfo untouched. Otherwise
    ''' the file's content replaces the instance's foreign keys.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function LoadForeignKeys(ByVal dbInfo As DatabaseInfo) _
        As ReadOnlyCollection(Of ForeignKey)

        If dbInfo Is Nothing Then _
            Throw New ArgumentNullException(NameOf(dbInfo))


        Dim filePath As String = GetForeignKeysFilePath(dbInfo)

        If Not File.Exists(filePath) Then Return Nothing

        Return LoadForeignKeys(dbInfo,
                               filePath)

        '<fertig>
    End Function

    ''' <summary>
    ''' Reads the file line by line. The first line supplies the property names and each later line
    ''' becomes one ForeignKey built for dbInfo's app type.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Private Function LoadForeignKeys(ByVal dbInfo As DatabaseInfo,
                                     ByVal filePath As String) _
        As ReadOnlyCollection(Of ForeignKey)

        If dbInfo Is Nothing Then _
            Throw New ArgumentNullException(NameOf(dbInfo))

        If String.IsNullOrWhiteSpace(filePath) Then _
            Throw New ArgumentNullException(NameOf(filePath))

        ' This overload requires the file, unlike the public one, which returns Nothing when it is
        ' missing.
        If Not File.Exists(filePath) Then _
            Throw New FileNotFoundException($"Die Datei ""{filePath}"" konnte nicht gefunden werden")

        Dim list As New List(Of ForeignKey)
        Using sr As New StreamReader(filePath, Encoding.UTF8)

            Dim isHeader As Boolean = True
            Dim prps As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(ForeignKey))
            Dim names As String() = New String() {}

            Do Until sr.EndOfStream
                Dim row As String = sr.ReadLine

                ' Only the first line is treated as the header; names keeps its values for the
                ' rest of the loop.
                If isHeader Then
                    names = row.Split("|"c)
                Else
                    list.Add(CreateForeignKeyObj(dbInfo.DBAppType, row, names, prps))
                End If
                isHeader = False
            Loop

        End Using

        ' Stores the loaded list in dbInfo's _ForeignKeys and returns it through the ForeignKeys
        ' property, so the caller and the instance see the same keys.
        dbInfo._ForeignKeys = New ReadOnlyCollection(Of ForeignKey)(list)
        Return dbInfo.ForeignKeys

        '<fertig>
    End Function

    ''' <summary>
    ''' Builds one ForeignKey from a data row by matching each value to the header name at the same
    ''' position, not by the current property order. A file written before the properties were
    ''' reordered therefore still loads.
    ''' </summary>
    Private Function CreateForeignKeyObj(ByVal dbAppType As DBAppType,
                                         ByVal row As String,
                                         ByVal prpNames As String(),
                                         ByVal prps As PropertyDescriptorCollection) As ForeignKey

        ' Whitespace-only rows, such as a trailing blank line, give Nothing instead of a key.
        If String.IsNullOrWhiteSpace(row) Then _
            Return Nothing

        Dim vals As String() = row.Split("|"c)
        ' Each row must have exactly as many fields as the header. Three names and four values,
        ' for example, throw before any property is set.
        If vals.Length <> prpNames.Length Then
            Throw New InvalidOperationException("Die Anzahl Werte stimmen nicht mit den Anzahl Überschriften überein!")
        End If

        Dim result As New ForeignKey(dbAppType)

        For idx As Integer = 0 To prpNames.Length - 1
            ' The lookup ignores case. A header name with no matching property gives Nothing, and
            ' the null-conditional calls below then skip that column.
            Dim prp As PropertyDescriptor = prps.Find(prpNames(idx), True)

            ' Boolean values are parsed with CBool, matching the integer form CreateRow writes.
            If prp?.PropertyType Is GetType(Boolean) Then
                prp?.SetValue(result, CBool(vals(idx)))
                Continue For
            End If

            ' Numeric text goes into non-String properties as Integer. String properties keep text
            ' such as "42" as it is, so numeric-looking names are not converted.
            If IsNumeric(vals(idx)) AndAlso prp?.PropertyType IsNot GetType(String) Then
                prp?.SetValue(result, CInt(vals(idx)))
                Continue For
            End If

            prp?.SetValue(result, vals(idx))
        Next

        Return result

        '<fertig>
    End Function

#End Region

#End Region

#Region " Backup "

    ''' <summary>
    ''' Asks the Anywhere tools to stop the named database by running dbstop through cmd.exe in a
    ''' visible window and waiting for it to finish. True means the exit code was 0.
    ''' </summary>
    Public Function AnyStopDB(ByVal dbName As String) As Boolean

        ' A blank name returns False without starting a process.
        If String.IsNullOrWhiteSpace(dbName) Then Return False

        ' A name containing any of these cmd metacharacters returns False before the command line
        ' is built.
        If dbName.IndexOfAny("&|<>^""%()".ToCharArray()) >= 0 Then Return False

        Try
            ' Errors from starting the process are turned into False, like a non-zero exit code.
            Return RunCMD("dbstop " & dbName, True, True, False) = 0
        Catch ex As Exception
            Return False
        End Try

        '<fertig>
    End Function


#Region " Backup "

    ''' <summary>
    ''' Copies an Anywhere database file and its .log file into a folder named after the file plus
    ''' _Bak, next to the original. For C:\Data\app.db that is C:\Data\app_Bak, holding app.db and
    ''' app.log. Other app types return True at once because nothing is backed up for them.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function AnyDBCreateBackup(ByVal sysDBInfo As DBInfoBase) As Boolean

        If sysDBInfo Is Nothing Then _
            Throw New ArgumentNullException(NameOf(sysDBInfo))

        If Not sysDBInfo.DBAppType = DBAppType.Anywhere Then Return True

        ' A missing database file counts as failure, not as nothing to do.
        If Not File.Exists(sysDBInfo.DBFile) Then Return False

        Try
            Dim nameWE As String = Path.GetFileNameWithoutExtension(sysDBInfo.DBFile)
            Dim dbBakPath As String = Path.Combine(Path.GetDirectoryName(sysDBInfo.DBFile), nameWE & "_Bak")

            Dim sysDBLogFilePath As String = Path.Combine(Path.GetDirectoryName(sysDBInfo.DBFile), nameWE & ".log")

            Dim dbCopyFilePath As String = Path.Combine(dbBakPath, Path.GetFileName(sysDBInfo.DBFile))
            Dim sysDBLogCopyFilePath As String = Path.Combine(dbBakPath, Path.GetFileName(sysDBLogFilePath))

            ' Clears attributes such as read-only on earlier copies so the recursive delete below
            ' can remove them.
            If File.Exists(dbCopyFilePath) Then
                File.SetAttributes(dbCopyFilePath, FileAttributes.Normal)
            End If
            If File.Exists(sysDBLogCopyFilePath) Then
                File.SetAttributes(sysDBLogCopyFilePath, FileAttributes.Normal)
            End If

            ' Any earlier backup is deleted first, so the folder only ever holds the latest copy.
            If Directory.Exists(dbBakPath) Then
                Directory.Delete(dbBakPath, True)
            End If

            Directory.CreateDirectory(dbBakPath)

            File.Copy(sysDBInfo.DBFile, dbCopyFilePath, True)
            ' The log file is optional; without it only the database file is copied.
            If File.Exists(sysDBLogFilePath) Then
                File.Copy(sysDBLogFilePath, sysDBLogCopyFilePath, True)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

        '<fertig>
    End Function

    ''' <summary>
    ''' Copies the _Bak files back over the live database and log, then deletes the folder, so a
    ''' backup can be restored only once. Without a backup folder it returns True and changes
    ''' nothing.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function AnyDBRestoreBackup(ByVal sysDBInfo As DBInfoBase) As Boolean

        If sysDBInfo Is Nothing Then _
            Throw New ArgumentNullException(NameOf(sysDBInfo))

        If Not sysDBInfo.DBAppType = DBAppType.Anywhere Then Return True

        Try
            Dim nameWE As String = Path.GetFileNameWithoutExtension(sysDBInfo.DBFile)
            Dim dbBakPath As String = Path.Combine(Path.GetDirectoryName(sysDBInfo.DBFile), nameWE & "_Bak")
            Dim sysDBLogFilePath As String = Path.Combine(Path.GetDirectoryName(sysDBInfo.DBFile), nameWE & ".log")

            'Prüfen ob Backup-Ordner vorhanden, wenn nicht handelt es sich um Keine Anwendungs DB
            If Directory.Exists(dbBakPath) Then

                Dim dbCopyFilePath As String = Path.Combine(dbBakPath, Path.GetFileName(sysDBInfo.DBFile))
                Dim sysDBLogCopyFilePath As String = Path.Combine(dbBakPath, Path.GetFileName(sysDBLogFilePath))

                If File.Exists(dbCopyFilePath) Then
                    File.SetAttributes(dbCopyFilePath, FileAttributes.Normal)
                End If
                If File.Exists(sysDBLogCopyFilePath) Then
                    File.SetAttributes(sysDBLogCopyFilePath, FileAttributes.Normal)
                End If

                ' Clears attributes on the live files too, so File.Copy can overwrite them. A
                ' missing database file throws here, and the Catch turns that into False.
                File.SetAttributes(sysDBInfo.DBFile, FileAttributes.Normal)
                If File.Exists(sysDBLogFilePath) Then
                    File.SetAttributes(sysDBLogFilePath, FileAttributes.Normal)
                End If

                If File.Exists(dbCopyFilePath) Then
                    File.Copy(dbCopyFilePath, sysDBInfo.DBFile, True)
                End If
                If File.Exists(sysDBLogCopyFilePath) Then
                    File.Copy(sysDBLogCopyFilePath, sysDBLogFilePath, True)
                End If

                ' Removing the folder afterwards means a later AnyDBDeleteBackup or restore finds
                ' nothing.
                Directory.Delete(dbBakPath, True)

            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

        '<fertig>
    End Function

    ''' <summary>
    ''' Throws the backup away without restoring it, as the final step after the live database is
    ''' kept.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function AnyDBDeleteBackup(ByVal sysDBInfo As DBInfoBase) As Boolean

        If sysDBInfo Is Nothing Then _
            Throw New ArgumentNullException(NameOf(sysDBInfo))

        If Not sysDBInfo.DBAppType = DBAppType.Anywhere Then Return True

        Try
            Dim nameWE As String = Path.GetFileNameWithoutExtension(sysDBInfo.DBFile)
            Dim dbBakPath As String = Path.Combine(Path.GetDirectoryName(sysDBInfo.DBFile), nameWE & "_Bak")
            Dim sysDBLogFilePath As String = Path.Combine(Path.GetDirectoryName(sysDBInfo.DBFile), nameWE & ".log")

            'Prüfen ob Backup-Ordner vorhanden, wenn nicht handelt es sich um Keine Anwendungs DB
            If Directory.Exists(dbBakPath) Then

                Dim dbCopyFilePath As String = Path.Combine(dbBakPath, Path.GetFileName(sysDBInfo.DBFile))
                Dim sysDBLogCopyFilePath As String = Path.Combine(dbBakPath, Path.GetFileName(sysDBLogFilePath))

                ' Attributes are cleared first for the same reason as in AnyDBCreateBackup, so the
                ' recursive delete does not fail on read-only copies.
                If File.Exists(dbCopyFilePath) Then
                    File.SetAttributes(dbCopyFilePath, FileAttributes.Normal)
                End If
                If File.Exists(sysDBLogCopyFilePath) Then
                    File.SetAttributes(sysDBLogCopyFilePath, FileAttributes.Normal)
                End If

                Directory.Delete(dbBakPath, True)

            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

        '<fertig>
    End Function

#End Region

#End Region


    ''' <summary>
    ''' Runs a command line through cmd.exe and returns its exit code when waiting, or 0 at once
    ''' when not waiting. A 0 then only means the process was started.
    ''' </summary>
    Public Function RunCMD(ByVal command As String,
                           Optional ByVal ShowWindow As Boolean = False,
                           Optional ByVal WaitForProcessComplete As Boolean = False,
                           Optional ByVal permanent As Boolean = False) As Integer

        Using myProcess As New Process()

        'Tell Window to start "cmd.exe"
        Dim myProcessStartInfo As New ProcessStartInfo()

        ' /K keeps the console open after the command, which only makes sense when the window is
        ' shown. Every other combination uses /C, which closes the console when the command ends.
        If ShowWindow AndAlso permanent Then
            myProcessStartInfo.Arguments = " /K " & command
        Else
            myProcessStartInfo.Arguments = " /C " & command
        End If

        myProcessStartInfo.FileName = "cmd.exe"
        ' CreateNoWindow and the window style both follow ShowWindow, so a hidden run opens no
        ' console at all.
        myProcessStartInfo.CreateNoWindow = Not ShowWindow

        If ShowWindow Then
            myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
        Else
            myProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        End If

        myProcess.StartInfo = myProcessStartInfo
        myProcess.Start()

        If WaitForProcessComplete Then

            ' Wait to allow cmd to execute
            Do
                ' Cmd is still executing
            Loop Until myProcess.HasExited
            ' ExitCode is read before the Using block disposes the process, because it cannot be
            ' read afterwards.
            Return myProcess.ExitCode
        Else
            'Return 0 If Not Waiting.
            Return 0
        End If
        End Using

        '<fertig>
    End Function

    ''' <summary>
    ''' Tries to open the file for read and write with no sharing and closes it again at once. True
    ''' only when that open fails because another handle holds or locks the file.
    ''' </summary>
    Friend Function IsFileOpen(ByVal [file] As FileInfo) As Boolean
        Try
            [file].Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
        Catch ex As Exception

            ' Other failures, such as a missing file or denied access, fall through to False, so
            ' False does not mean the file can be opened.
            If TypeOf ex Is IOException AndAlso
               IsFileLocked(ex) Then Return True
        End Try

        Return False
    End Function

    Private Function IsFileLocked(ByVal exception As Exception) As Boolean
        ' Keeps the low 16 bits of the HRESULT, where the Win32 error code sits. For example,
        ' 0x80070020 gives 0x20, which is 32.
        Dim errorCode As Int32 = Marshal.GetHRForException(exception) And
                                 &HFFFF
        Return errorCode = 32 OrElse errorCode = 33 '32 = ERROR_SHARING_VIOLATION, 33 = ERROR_LOCK_VIOLATION
    End Function


#Region " DB App Info"


    ''' <summary>
    ''' Works out the server product, version and app type from the provider's
    ''' DataSourceInformation. A null connection gives Nothing; an unrecognised product throws.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDBAppInfo(ByVal connection As DbConnection) _
        As DBAppInfo

        If connection Is Nothing Then Return Nothing

        Dim dtDSI As DataTable = GetDataSourceInformation(connection)

        ' Without at least one row the product cannot be identified, so this fails before reading
        ' any column.
        If dtDSI Is Nothing OrElse dtDSI.Rows.Count = 0 Then _
            Throw New InvalidOperationException("DB App Typ konnte nicht ermittelt werden.")

        Try
            Dim name As String = CStr(dtDSI.Rows(0)("DataSourceProductName"))
            Dim version As String = CStr(dtDSI.Rows(0)("DataSourceProductVersion"))

            Dim type As DBAppType = DBAppType.Unknown
            ' Upper-cased invariantly, so "Microsoft SQL Server" and "microsoft sql server" both
            ' map to MSSql.
            Select Case name.ToUpperInvariant
                Case "MICROSOFT SQL SERVER"
                    type = DBAppType.MSSql
                Case "ADAPTIVE SERVER ANYWHERE"
                    type = DBAppType.Anywhere
                Case "MARIADB"
                    ' MariaDB stands in for SQL Server; Unknown reads the schema with the unprefixed SqlStrings.
                Case Else
                    Throw New InvalidOperationException("DB App Typ konnte nicht ermittelt werden.")
            End Select

            Return New DBAppInfo(name, version, type)

        Catch ex As Exception
            ' Every failure inside the Try is wrapped here, the unknown-product throw and missing
            ' columns included, so callers get one InvalidOperationException with the cause as
            ' InnerException.
            Throw New InvalidOperationException("Fehler beim Abrufen des DB App Typs:" & vbNewLine &
                                                ex.Message, ex)
        End Try

        '<fertig/>
    End Function

    ''' <summary>
    ''' Reads DataSourceInformation and puts the connection back in the state it was found in.
    ''' </summary>
    Private Function GetDataSourceInformation(ByVal connection As DbConnection) _
        As DataTable

        If connection Is Nothing Then Return Nothing

        ' The state is remembered before opening, so the Finally closes only a connection this
        ' method opened. A connection the caller already had open stays open.
        Dim state As ConnectionState = connection.State
        Try
            If Not state.HasFlag(ConnectionState.Open) Then connection.Open()

            Return GetSchemaCollection(connection, "DataSourceInformation")
        Finally
            If Not state.HasFlag(ConnectionState.Open) Then connection.Close()
        End Try

        '<fertig/>
    End Function


    ''' <summary>
    ''' GetSchema; Mono's ODBC provider has no schema metadata and throws for every collection.
    ''' There DataSourceInformation is read from @@VERSION and Tables/Views from INFORMATION_SCHEMA
    ''' of the connection's database; other collections give Nothing.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Friend Function GetSchemaCollection(ByVal connection As DbConnection, ByVal collectionName As String) As DataTable
        ' Any exception other than ArgumentNullException from an OdbcConnection propagates
        ' unchanged, so other providers never reach the fallback below.
        Try
            Return connection.GetSchema(collectionName)
        Catch ex As ArgumentNullException When TypeOf connection Is Odbc.OdbcConnection
            Using cmd As DbCommand = connection.CreateCommand()
                Dim result As New DataTable(collectionName)
                ' The fallback table uses the DataSourceProductName and DataSourceProductVersion
                ' columns that GetDBAppInfo reads.
                If collectionName = "DataSourceInformation" Then
                    cmd.CommandText = "SELECT @@VERSION"
                    Dim version As String = CStr(cmd.ExecuteScalar())
                    result.Columns.Add("DataSourceProductName")
                    result.Columns.Add("DataSourceProductVersion")
                    ' A version text containing MariaDB gives "MariaDB". Text starting with
                    ' "Microsoft SQL Server" gives that name. Anything else passes the raw version
                    ' through as the product name, which GetDBAppInfo then rejects.
                    result.Rows.Add(If(version.Contains("MariaDB"), "MariaDB", If(version.StartsWith("Microsoft SQL Server"), "Microsoft SQL Server", version)), version)
                ElseIf collectionName = "Tables" OrElse collectionName = "Views" Then
                    ' ODBC binds ? placeholders by position, so the three parameters below must be
                    ' added in this order: table type, then database for the schema, then database
                    ' for the catalog.
                    cmd.CommandText = "SELECT TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = ? AND (TABLE_SCHEMA = ? OR TABLE_CATALOG = ?)"
                    ' The database name is compared with both schema and catalog. MariaDB stores
                    ' the database in TABLE_SCHEMA, while SQL Server stores it in TABLE_CATALOG.
                    For Each value In {If(collectionName = "Tables", "BASE TABLE", "VIEW"), connection.Database, connection.Database}
                        Dim par As DbParameter = cmd.CreateParameter()
                        par.Value = value
                        cmd.Parameters.Add(par)
                    Next
                    Using rdr As DbDataReader = cmd.ExecuteReader()
                        result.Load(rdr)
                    End Using
                ElseIf collectionName = "DataTypes" Then
                    ' The SQL Server names DataTypeConversion maps, with the ODBC type SQL Server's driver reports for each.
                    result.Columns.Add("TypeName")
                    ' ProviderDbType holds the OdbcType as an integer, the numeric provider type
                    ' code.
                    result.Columns.Add("ProviderDbType", GetType(Integer))
                    result.Columns.Add("DataType")
                    For Each item In New Dictionary(Of AtDataType, Odbc.OdbcType) From {
                        {AtDataType.VarChar, Odbc.OdbcType.VarChar}, {AtDataType.Int, Odbc.OdbcType.Int}, {AtDataType.Single, Odbc.OdbcType.Real},
                        {AtDataType.DateTime, Odbc.OdbcType.DateTime}, {AtDataType.SmallDateTime, Odbc.OdbcType.Date}, {AtDataType.Image, Odbc.OdbcType.VarBinary},
                        {AtDataType.Guid, Odbc.OdbcType.UniqueIdentifier}, {AtDataType.Boolean, Odbc.OdbcType.Bit}, {AtDataType.Double, Odbc.OdbcType.Double},
                        {AtDataType.Decimal, Odbc.OdbcType.Decimal}}
                        ' One row per mapped type: the SQL Server type name, the ODBC type code
                        ' and the full name of the .NET type.
                        result.Rows.Add(DataTypeConversion.GetSqlDataType(item.Key, DBAppType.MSSql), CInt(item.Value), DataTypeConversion.GetDotNetType(item.Key).FullName)
                    Next
                Else
                    ' Any other collection name gives Nothing instead of an empty table.
                    Return Nothing
                End If
                Return result
            End Using
        End Try
    End Function

#End Region

End Module

''' <summary>
''' Immutable product name, version text and app type of a database server, set once through the
''' constructor as GetDBAppInfo builds it.
''' </summary>
Public Structure DBAppInfo

    Public Sub New(ByVal name As String,
                   ByVal version As String,
                   ByVal type As DBAppType)
        Me.Name = name
        Me.Version = version
        Me.Type = type
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property Version As String
    Public ReadOnly Property Type As DBAppType

End Structure
