' Holds one shared database session for the import/export process. A single cached instance wraps
' a DatabaseInfo built from the connection string and Arguments, and every query, insert and
' update runs through commands that instance creates. Callers first call GetInstance with
' arguments, then start work with TryOpenConnection or BeginTransaction, and end it with Commit or
' Rollback, which also close the connection. Reads go through GetSqlDataReaderbyQuery, which the
' Convert helpers wrap. Writes build INSERT or UPDATE text with positional ? placeholders and bind
' typed ODBC parameters in the same column order, loading binary columns from files under
' BinaryData.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Ixtelix.Core
Imports Ixtelix.Data.Info
Imports System.Text
Imports Ixtelix.DBExpImp.Api.Utils
Imports Ixtelix.Coding
Imports Ixtelix.Data.Core

Friend Class SingletonPattern

    ''' <summary>
    ''' Shared across all callers. It is set by the first GetInstance(connectionString, args) and
    ''' cleared only by RebootInstance.
    ''' </summary>
    Private Shared instance As SingletonPattern
    ''' <summary>
    ''' Chosen once in the constructor. It stays Nothing when args.Conn matches neither case handled
    ''' there.
    ''' </summary>
    Private ReadOnly _dbInfo As DatabaseInfo
    ''' <summary>
    ''' Passed to every ShowError call, so error reporting follows the Silent argument given when
    ''' the instance was created.
    ''' </summary>
    Private isSilent As Boolean

    ''' <summary>
    ''' Uses the SqlServer provider only for a Manual connection that imports into MSSqlServer.
    ''' Every other ODBC or Manual case uses ODBC (the commands are cast to OdbcCommand).
    ''' </summary>
    Private Sub New(connectionString As String, args As Arguments)
        isSilent = args.Silent

        Select Case args.Conn
            Case ConnType.ODBC
                _dbInfo = New DatabaseInfo(ProviderName.Odbc, connectionString, True, False)
            Case ConnType.Manual
                If args.ProcessType = ImpExpProcess.Import AndAlso
                   args.DbType = DataBaseType.MSSqlServer Then
                    _dbInfo = New DatabaseInfo(ProviderName.SqlServer, connectionString, True, False)
                Else
                    _dbInfo = New DatabaseInfo(ProviderName.Odbc, connectionString, True, False)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Forgets the cached instance so the next GetInstance with arguments builds a fresh one from
    ''' new settings. The old instance's connection is not closed here.
    ''' </summary>
    Public Shared Sub RebootInstance()
        instance = Nothing
    End Sub

    ''' <summary>
    ''' Arguments are used only when no instance exists. Later calls return the cached instance and
    ''' ignore a different connection string or args.
    ''' </summary>
    Public Shared Function GetInstance(connectionString As String, args As Arguments) As SingletonPattern
        If instance Is Nothing Then
            instance = New SingletonPattern(connectionString, args)
            Utils.Log.Debug("Design Pattern Singleton: getInstance()")
        End If
        Return instance
    End Function

    ''' <summary>
    ''' For code that runs after setup. It throws NoNullAllowedException if no instance has been
    ''' created since start or since the last RebootInstance.
    ''' </summary>
    Public Shared Function GetInstance() As SingletonPattern
        If instance Is Nothing Then
            Throw New NoNullAllowedException()
        End If

        Return instance
    End Function

    ''' <summary>
    ''' Returns True when a transaction starts. Only OdbcException is caught and logged; any other
    ''' exception propagates to the caller.
    ''' </summary>
    Public Function TryOpenConnection() As Boolean
        Try
            BeginTransaction()

            Return True
        Catch ex As Odbc.OdbcException
            Utils.Log.Error(ex)
            Return False
        End Try
    End Function

    Public Sub BeginTransaction()
        DBInfo.BeginTransaction()
    End Sub

    ''' <summary>
    ''' The connection is closed right after the rollback, so it is not left open once a transaction
    ''' ends here. A close failure surfaces as InvalidOperationException from CloseConnection.
    ''' </summary>
    Public Sub Rollback()
        DBInfo.RollbackTransaction()
        Me.CloseConnection()
    End Sub

    ''' <summary>
    ''' Same order as Rollback: commit first, then close. A close failure after a successful commit
    ''' still throws.
    ''' </summary>
    Public Sub Commit()
        DBInfo.CommitTransaction()
        Me.CloseConnection()
    End Sub

    ''' <summary>
    ''' On an ODBC error the failure is logged and reported, and callers get an empty string instead
    ''' of an exception.
    ''' </summary>
    Public Function GetServer() As String
        Try
            Return DBInfo.Connection.DataSource
        Catch ex As Odbc.OdbcException
            Utils.Log.Error(ex)
            ShowError(ex.Message, isSilent)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Same error handling as GetServer: an empty string signals failure.
    ''' </summary>
    Public Function GetDBName() As String
        Try
            Return DBInfo.Connection.Database
        Catch ex As Odbc.OdbcException
            Utils.Log.Error(ex)
            ShowError(ex.Message, isSilent)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Closes only an Open connection, so calling it again or on a closed connection does nothing.
    ''' ODBC errors are logged and rethrown as InvalidOperationException.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            If DBInfo.Connection.State = ConnectionState.Open Then
                DBInfo.Connection.Close()
            End If
        Catch ex As Odbc.OdbcException
            Utils.Log.Error(ex)
            ShowError($"Not disconnected the database: {ex.Message}", isSilent)
            Throw New InvalidOperationException($"Not disconnected the database: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' The returned reader stays open and belongs to the caller, who must close it; the Convert
    ''' methods below do so after reading. The failing query text is logged at debug level, and the
    ''' ODBC error is rethrown as InvalidOperationException.
    ''' </summary>
    Public Function GetSqlDataReaderbyQuery(ByVal query As String) As Common.DbDataReader
        Try
            Dim sqlCommand As Common.DbCommand = CreateCommand(query)
            Dim sqlReader As Common.DbDataReader = sqlCommand.ExecuteReader()

            Return sqlReader
        Catch ex As Odbc.OdbcException
            Utils.Log.Debug("QueryError: " & query)
            Utils.Log.Error(ex)
            ShowError(String.Format("Error while executing the query: {0}{1}Error: {2} {3}", vbCrLf, vbCrLf, vbCrLf, ex.Message), isSilent)
            Throw New InvalidOperationException(String.Format("Error while executing the query: {0}{1}Error: {2} {3}", vbCrLf, vbCrLf, vbCrLf, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Builds the command but does not execute it. Callers add parameters in the same order as the
    ''' ? placeholders in query.
    ''' </summary>
    Friend Function CreateCommand(ByVal query As String) As Common.DbCommand
        Dim command As Common.DbCommand = DBInfo.CreateDbCommand(300)
        command.CommandText = query

        Return command
    End Function

    Public ReadOnly Property DBInfo As DatabaseInfo
        Get
            Return _dbInfo
        End Get
    End Property

    Friend ReadOnly Property Transaction As Common.DbTransaction
        Get
            Return DBInfo.Transaction
        End Get
    End Property

    ''' <summary>
    ''' Each reader row becomes one inner list of field values in column order, converted with
    ''' ToString, so a DBNull field becomes an empty string. For example, a row (7, NULL, "x")
    ''' yields {"7", "", "x"}. An empty result gives an empty outer list.
    ''' </summary>
    Public Function ConvertQueryToMatrix(ByVal query As String) As List(Of List(Of String))
        Dim dr As Common.DbDataReader = GetSqlDataReaderbyQuery(query)
        Dim impList As New List(Of List(Of String))

        For Each item In dr
            Dim newList As New List(Of String)
            For i = 0 To dr.FieldCount - 1
                newList.Add(dr.GetValue(i).ToString())
            Next
            impList.Add(newList)
        Next

        dr.Close()

        Return impList
    End Function

    ''' <summary>
    ''' Every field of every row becomes its own TableInfo with only TableName set. A one-column
    ''' query gives one entry per row; a two-column query gives two entries per row.
    ''' </summary>
    Public Function ConvertColumnQueryToTableInfo(query As String) As TableInfoCollection
        Dim dr As Common.DbDataReader = GetSqlDataReaderbyQuery(query)
        Dim col As New TableInfoCollection

        For Each item In dr
            For i = 0 To dr.FieldCount - 1
                col.Add(New TableInfo With {
                        .TableName = dr.GetValue(i).ToString
                })
            Next
        Next

        dr.Close()

        Return col
    End Function

    ''' <summary>
    ''' Flattens the result row by row. Two rows (a, b) and (c, d) give {"a", "b", "c", "d"}.
    ''' </summary>
    Public Function ConvertColumnQueryToList(ByVal query As String) As List(Of String)
        Dim dr As Common.DbDataReader = GetSqlDataReaderbyQuery(query)
        Dim col As New List(Of String)

        For Each item In dr
            For i = 0 To dr.FieldCount - 1
                col.Add(dr.GetValue(i).ToString)
            Next
        Next

        dr.Close()

        Return col
    End Function

    ''' <summary>
    ''' Returns the affected-row count from ExecuteNonQuery. success is set to False before the
    ''' error is rethrown, so a caller that catches InvalidOperationException can still read it.
    ''' </summary>
    Public Function ExecuteQuery(ByVal query As String, Optional ByRef success As Boolean = False) As Integer
        Dim result As Integer
        Try
            Dim sqlCommand As Common.DbCommand = CreateCommand(query)
            result = sqlCommand.ExecuteNonQuery()
            success = True
        Catch ex As Odbc.OdbcException
            success = False
            Utils.Log.Error(ex)
            ShowError(String.Format("Error while executing the query: {0}{1}Error: {2} {3}", vbCrLf, vbCrLf, vbCrLf, ex.Message), isSilent)
            Throw New InvalidOperationException(String.Format("Error while executing the query: {0}{1}Error: {2} {3}", vbCrLf, vbCrLf, vbCrLf, ex.Message))
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Inserts one row using only columns flagged IsExistsInDB. Binary columns are read from files
    ''' in path\BinaryData\&lt;table&gt;, where a file belongs to a row and column when its name is
    ''' &lt;key&gt;.&lt;column&gt;; for example, key 42 and column Photo match 42.Photo.
    ''' </summary>
    Public Function InsertBinaryFiles(ByVal impData As ImportData, ByVal path As String, ByVal dbAppType As DBAppType) As Boolean
        Dim result = 0
        Dim sColumns As String = ""
        Dim sValues As String = ""
        Dim pathImport As String = ""
        For sc = 0 To impData.Count - 1
            If impData(sc).IsExistsInDB Then
                sColumns = sColumns & String.Format("[{0}],", impData(sc).ColumnName)
                sValues = sValues & "?,"
            End If
        Next
        sColumns = RemoveLastChar(sColumns)
        sValues = RemoveLastChar(sValues)
        sColumns = String.Format("INSERT INTO [{0}] ({1}) VALUES ({2}); ", impData.TableName, sColumns, sValues)
        pathImport = String.Format("{0}\BinaryData\{1}", path, impData.TableName)

        Dim nameNewFiles As New List(Of String)
        Dim fullNewFileName As New List(Of String)
        Dim list_path_files As New List(Of String)
        ' If the folder is missing, the lists stay empty and every binary column gets DBNull.
        ' fullNewFileName holds each file's name rebuilt as its base name, a dot, then the
        ' extension without its first character, so that it matches the <key>.<column> pattern.
        ' Its indexes line up with list_path_files.
        If UtilsFile.ExistDirectory(pathImport) Then
            list_path_files = UtilsFile.GetListNamesOfPath(pathImport)
            For item = 0 To list_path_files.Count - 1
                nameNewFiles.Add(UtilsFile.GetFileNameWithOutExtension(list_path_files(item)))
                Dim extension As String = UtilsFile.GetExtension(list_path_files(item)).Remove(0, 1)
                fullNewFileName.Add($"{UtilsFile.GetFileNameWithOutExtension(list_path_files(item))}.{extension}")
            Next
        End If

        ' Key used to build binary file names. The primary key column fills it when that column
        ' comes before the binary columns in impData; otherwise the first binary column's own
        ' value fills it.
        Dim keydf As Object = Nothing

        Using param_res As Odbc.OdbcCommand = CreateCommand(sColumns)

            For x = 0 To impData.Count - 1
                If impData(x).IsExistsInDB Then
                    Dim value As Object = impData(x).GetValidValue

                    Dim name As String = String.Format("{0}", impData(x).ColumnName)
                    Dim name_at As String = String.Format("@{0}", impData(x).ColumnName)

                    If impData.HasPrimaryKey AndAlso name.Equals(impData.PrimaryKey(0), StringComparison.CurrentCultureIgnoreCase) Then
                        keydf = value
                    End If

                    Dim type As Odbc.OdbcType = GetOdbcType(impData(x).DataType, isSilent, dbAppType)
                    Dim nameFile As String = String.Empty

                    If IsBinary(type) Then ' it's a binary type

                        If IsNothing(keydf) Then
                            keydf = value
                        End If

                        Dim fileI As String = String.Format("{0}.{1}", keydf, name)

                        If fullNewFileName.Contains(fileI) Then
                            Dim indexI As Integer = fullNewFileName.IndexOf(fileI)
                            nameFile = list_path_files(indexI)
                        End If

                        ' An empty folder list forces DBNull. Otherwise the matched file's bytes
                        ' are used, and a binary column with no matching file gets DBNull.
                        If list_path_files.Count = 0 Then
                            value = DBNull.Value
                        ElseIf UtilsFile.ExistFile(nameFile) = True Then
                            value = UtilsFile.GetBytes(nameFile)
                        Else
                            value = DBNull.Value
                        End If

                    End If

                    ' Parameters are added in the same order as the columns in the INSERT text,
                    ' because ODBC binds ? placeholders by position. The @ names only serve to
                    ' look up the parameter in SetParameter.
                    param_res.Parameters.Add(name_at, type)
                    SetParameter(param_res, type, impData(x).AllowNull, name_at, value)
                End If
            Next

            result = param_res.ExecuteNonQuery()
        End Using

        Return (result = 0)
    End Function

    ''' <summary>
    ''' Updates the row identified by the first primary key column. Every other column flagged
    ''' IsExistsInDB goes into SET, and the key becomes the WHERE parameter. impData must contain
    ''' its primary key among the IsExistsInDB columns; otherwise primaryKeyImportDataDetail is
    ''' still Nothing when the query text is built.
    ''' </summary>
    Friend Sub Update(impData As ImportData, ByVal pathImport As String, ByVal dbAppType As DBAppType)
        Dim iColumns As String = ""
        Dim impDataDetailList As New List(Of ImportDataDetail)
        Dim primaryKeyImportDataDetail As ImportDataDetail = Nothing
        For i = 0 To impData.Count - 1
            If impData(i).IsExistsInDB Then
                Dim name As String = String.Format("{0}", impData(i).ColumnName)
                If impData.HasPrimaryKey AndAlso name.Equals(impData.PrimaryKey(0), StringComparison.CurrentCultureIgnoreCase) Then
                    primaryKeyImportDataDetail = impData(i)
                Else
                    impDataDetailList.Add(impData(i))
                    iColumns = iColumns & String.Format("[{0}] = ?,", name)
                End If
            End If
        Next
        iColumns = RemoveLastChar(iColumns)
        Dim strQuery As String = String.Format("UPDATE [{0}] SET {1} WHERE [{2}] = ?", impData.TableName,
                                             iColumns, primaryKeyImportDataDetail.ColumnName)

        Using currentCommand As Odbc.OdbcCommand = CreateCommand(strQuery)
            For i = 0 To impDataDetailList.Count - 1


                Dim name As String = String.Format("{0}", impDataDetailList(i).ColumnName)
                Dim name_at As String = String.Format("@{0}", name)
                Dim value As Object = impDataDetailList(i).Value

                Dim type As Odbc.OdbcType = GetOdbcType(impDataDetailList(i).DataType, isSilent, dbAppType)
                Dim allowNull As Boolean = impDataDetailList(i).AllowNull

                ' Binary columns are read from pathImport\BinaryData\<table>\<keyValue>.<column>;
                ' for example, key 42 and column Photo give ...\42.Photo. A missing file sets
                ' DBNull.
                If IsBinary(type) Then ' is binary type
                    Dim key As String = String.Format("{0}.{1}", primaryKeyImportDataDetail.Value, name)
                    Dim nameFile As String = String.Format("{0}\BinaryData\{1}\{2}", pathImport, impData.TableName, key)

                    If UtilsFile.ExistFile(nameFile) = True Then
                        value = UtilsFile.GetBytes(nameFile)
                    Else
                        value = DBNull.Value
                    End If
                End If

                currentCommand.Parameters.Add(name_at, type)
                SetParameter(currentCommand, type, allowNull, name_at, value)
            Next

            ' The key parameter is added after all SET parameters so that it binds to the final ?
            ' in the WHERE clause.
            Dim typePK = GetOdbcType(primaryKeyImportDataDetail.DataType, isSilent, dbAppType)
            currentCommand.Parameters.Add(String.Format("@{0}", impData.PrimaryKey(0)), typePK)
            SetParameter(currentCommand, typePK, False, String.Format("@{0}", primaryKeyImportDataDetail.ColumnName), primaryKeyImportDataDetail.Value)

            currentCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The string "NULL" marks a missing value. Nullable columns get DBNull, a non-nullable Bit
    ''' gets False, and any other non-nullable column gets an empty string. Otherwise a Bit is True
    ''' only for "1", UniqueIdentifier parses the text as a Guid (malformed text throws), and dates
    ''' go through ConvertStringToDateTime.
    ''' </summary>
    Private Sub SetParameter(command As Odbc.OdbcCommand, ByVal dbcType As Odbc.OdbcType, isNull As Boolean,
                             var As String, value As Object)
        If value.Equals("NULL") Then
            If isNull Then
                command.Parameters(var).Value = DBNull.Value
            Else
                Select Case dbcType
                    Case Odbc.OdbcType.Bit
                        command.Parameters(var).Value = False
                    Case Else
                        command.Parameters(var).Value = String.Empty
                End Select
            End If
        Else
            Select Case dbcType
                Case Odbc.OdbcType.Bit
                    Dim bool As Boolean = value.ToString.Equals("1")
                    command.Parameters(var).Value = bool
                Case Odbc.OdbcType.UniqueIdentifier
                    command.Parameters(var).Value = New Guid(value.ToString)
                Case Odbc.OdbcType.VarChar
                    command.Parameters(var).Value = value
                Case Odbc.OdbcType.DateTime, Odbc.OdbcType.Date
                    command.Parameters(var).Value = ConvertStringToDateTime(value)
                Case Else
                    command.Parameters(var).Value = value
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Every column in impData is included regardless of IsExistsInDB. Binary values come from the
    ''' value text itself rather than from files.
    ''' </summary>
    Public Function Insert(ByVal impData As ImportData, ByVal dbAppType As DBAppType) As Boolean
        Dim result = 0

        Dim sColumns As String = ""
        Dim sValues As String = ""

        For x = 0 To impData.Count - 1
            sColumns = sColumns & String.Format("[{0}],", impData(x).ColumnName)
            sValues = sValues & "?,"
        Next

        sColumns = RemoveLastChar(sColumns)
        sValues = RemoveLastChar(sValues)

        sColumns = String.Format("INSERT INTO [{0}] ({1}) VALUES ({2}); ", impData.TableName, sColumns, sValues)

        Using param_res As Odbc.OdbcCommand = CreateCommand(sColumns)
            For x = 0 To impData.Count - 1
                Dim value As Object = impData(x).GetValidValue

                Dim name As String = String.Format("@{0}", impData(x).ColumnName)
                Dim type As Odbc.OdbcType = GetOdbcType(impData(x).DataType, isSilent, dbAppType)

                param_res.Parameters.Add(name, type)

                If value.Equals("NULL") Then
                    If impData(x).AllowNull Then
                        param_res.Parameters(name).Value = DBNull.Value
                    Else
                        Select Case type
                            Case Odbc.OdbcType.Bit
                                param_res.Parameters(name).Value = False
                            Case Else
                                param_res.Parameters(name).Value = String.Empty
                        End Select
                    End If
                Else
                    Select Case type
                        Case Odbc.OdbcType.Bit
                            Dim bool As Boolean = value.ToString.Equals("1")
                            param_res.Parameters(name).Value = bool
                        Case Odbc.OdbcType.UniqueIdentifier
                            ' A nullable Guid or VarChar column whose raw Value equals the text of
                            ' Guid.Empty is stored as NULL instead of a value.
                            If impData(x).AllowNull AndAlso impData(x).Value.Equals(Guid.Empty.ToString) Then
                                param_res.Parameters(name).Value = DBNull.Value
                            Else
                                param_res.Parameters(name).Value = New Guid(value.ToString)
                            End If
                        Case Odbc.OdbcType.VarChar
                            If impData(x).AllowNull AndAlso impData(x).Value.Equals(Guid.Empty.ToString) Then
                                param_res.Parameters(name).Value = DBNull.Value
                            Else
                                param_res.Parameters(name).Value = value
                            End If
                        Case Odbc.OdbcType.VarBinary
                            ' VarBinary text is stored as its ASCII bytes, one byte per character;
                            ' characters outside ASCII become '?'.
                            value = New ASCIIEncoding().GetBytes(value.ToString)
                            param_res.Parameters(name).Value = value
                        Case Odbc.OdbcType.DateTime, Odbc.OdbcType.Date
                            param_res.Parameters(name).Value = ConvertStringToDateTime(value)
                        Case Else
                            param_res.Parameters(name).Value = value
                    End Select
                End If
            Next

            result = param_res.ExecuteNonQuery()
        End Using

        Return (result = 0)
    End Function

    ''' <summary>
    ''' Produces only the statement head, ending with VALUES and a space, for a caller to append row
    ''' tuples. For table T with existing columns A and B it returns "INSERT INTO [T] ([A],[B])
    ''' VALUES ".
    ''' </summary>
    Public Function CreateInsertHeader(ByVal impData As ImportData) As String
        Dim strCommand As String = ""
        For sc = 0 To impData.Count - 1
            If impData(sc).IsExistsInDB Then
                strCommand = strCommand & String.Format("[{0}],", impData(sc).ColumnName)
            End If
        Next
        strCommand = RemoveLastChar(strCommand)
        strCommand = String.Format("INSERT INTO [{0}] ({1}) VALUES ", impData.TableName, strCommand)
        Return strCommand
    End Function

    ''' <summary>
    ''' Includes every item, even those not flagged IsExistsInDB, so index x in the result matches
    ''' impData(x) in AddAndAssingParameters.
    ''' </summary>
    Public Function GetParameterTypes(ByVal impData As ImportData, ByVal dbAppType As DBAppType) As List(Of Odbc.OdbcType)
        Dim paramTypes As New List(Of Odbc.OdbcType)
        For Each item In impData
            paramTypes.Add(GetOdbcType(item.DataType, isSilent, dbAppType))
        Next
        Return paramTypes
    End Function

    Friend Sub AddAndAssingParameters(currentCommand As Odbc.OdbcCommand, countRow As Integer, paramTypes As List(Of Odbc.OdbcType), impData As ImportData)
        For x = 0 To impData.Count - 1
            If impData(x).IsExistsInDB Then
                Dim value As Object = impData(x).GetValidValue
                Dim paramContext As String = String.Format("@{0}{1}", impData(x).ColumnName, countRow)
                If value.Equals("NULL") Then
                    If impData(x).AllowNull Then
                        currentCommand.Parameters.Add(paramContext, paramTypes(x)).Value = DBNull.Value
                    Else
                        Select Case paramTypes(x)
                            Case Odbc.OdbcType.Bit
                                currentCommand.Parameters.Add(paramContext, paramTypes(x)).Value = False
                            Case Else
                                currentCommand.Parameters.Add(paramContext, paramTypes(x)).Value = String.Empty
                        End Select
                    End If
                Else
                    Select Case paramTypes(x)
                        Case Odbc.OdbcType.Bit
                            currentCommand.Parameters.Add(paramContext, paramTypes(x)).Value = value.ToString.Equals("1")
                        Case Odbc.OdbcType.UniqueIdentifier
                            If impData(x).AllowNull AndAlso impData(x).Value.Equals(Guid.Empty.ToString) Then
                                currentCommand.Parameters.Add(paramContext, paramTypes(x)).Value = DBNull.Value
                            Else
                                currentCommand.Parameters.Add(paramContext, paramTypes(x)).Value = New Guid(value.ToString)
                            End If
                        Case Odbc.OdbcType.VarChar
                            If impData(x).AllowNull AndAlso impData(x).Value.Equals(Guid.Empty.ToString) Then
                                currentCommand.Parameters.Add(paramContext, paramTypes(x)).Value = DBNull.Value
                            Else
                                currentCommand.Parameters.Add(paramContext, paramTypes(x)).Value = value
                            End If
                        Case Odbc.OdbcType.VarBinary
                            value = New ASCIIEncoding().GetBytes(value.ToString)
                            currentCommand.Parameters.Add(paramContext, paramTypes(x)).Value = value
                        Case Odbc.OdbcType.DateTime, Odbc.OdbcType.Date
                            currentCommand.Parameters.Add(paramContext, paramTypes(x)).Value = ConvertStringToDateTime(value)
                        Case Else
                            currentCommand.Parameters.Add(paramContext, paramTypes(x)).Value = value
                    End Select
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parses a hex string, two characters per byte. "0A1F" has length 4 and gives the 2-byte array
    ''' {10, 31}. An empty string returns an empty array, and an odd length makes the last Substring
    ''' throw.
    ''' </summary>
    Overloads Function StringToByteArray(ByVal text As String) As Byte()
        Dim text_len As Integer = text.Length
        Dim result(text_len \ 2 - 1) As Byte

        For i As Integer = 0 To text_len - 1 Step 2
            result(i \ 2) = Convert.ToByte(text.Substring(i, 2), 16)
        Next i

        Return result
    End Function

End Class
