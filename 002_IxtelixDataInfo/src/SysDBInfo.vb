Imports Ixtelix.Data.Core

''' <summary>
''' Verbindungs- und Server-Informationen der System-Datenbank (ohne Schema-Listen).
''' Öffnet die Verbindung zur Prüfung und schliesst sie wieder.
''' </summary>
Public NotInheritable Class SysDBInfo
    Inherits DBInfoBase

    Public Sub New(provider As ProviderName, connectionString As String)
        MyBase.New(provider, connectionString)
    End Sub

    ''' <summary>
    ''' A database that cannot be reached leaves ConnectionIsValid False, which BaseDataSet.SetConnection
    ''' answers with False, instead of throwing.
    ''' </summary>
    Protected Overrides Sub Init(Optional keepOpenConnection As Boolean = False)
        OpenConnection()
        If ConnectionIsValid Then MyBase.Init(keepOpenConnection)
    End Sub

    ''' <summary>
    ''' True when the file exists and was written after the import registered under fileId, or no
    ''' import is registered. The imports are kept in the table SysFileImports of this database
    ''' (the report server's schema file creates it).
    ''' </summary>
    Public Function ShouldImportFile(fileId As String, filePath As String) As Boolean
        If String.IsNullOrWhiteSpace(filePath) OrElse Not IO.File.Exists(filePath) Then Return False
        Dim registered = ExecuteFileImportSql("SELECT [FileDate] FROM [SysFileImports] WHERE [FileId] = {0}", fileId)
        Return registered Is Nothing OrElse IsDBNull(registered) OrElse String.CompareOrdinal(CStr(registered), GetFileDate(filePath)) < 0
    End Function

    ''' <summary>
    ''' Registers the file's write time under fileId, so ShouldImportFile is False until it changes.
    ''' </summary>
    Public Sub RegisterFileImport(fileId As String, filePath As String)
        ExecuteFileImportSql("DELETE FROM [SysFileImports] WHERE [FileId] = {0}", fileId)
        ExecuteFileImportSql("INSERT INTO [SysFileImports] ([FileId], [FileDate]) VALUES ({0}, {1})", fileId, GetFileDate(filePath))
    End Sub

    Private Shared Function GetFileDate(filePath As String) As String
        Return IO.File.GetLastWriteTimeUtc(filePath).ToString("s", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Runs the statement with the values as parameters ({0}, {1} mark them) and returns the first
    ''' value; the connection is closed again if it was closed before.
    ''' </summary>
    Private Function ExecuteFileImportSql(sql As String, ParamArray values As Object()) As Object
        Dim wasOpen As Boolean = Connection.State.HasFlag(ConnectionState.Open)
        OpenConnectionWithValidation()
        Try
            Using cmd = CreateDbCommand()
                Dim names As New List(Of String)
                For Each value In values
                    Dim par = cmd.CreateParameter()
                    par.ParameterName = "@p" & (names.Count + 1).ToString(Globalization.CultureInfo.InvariantCulture)
                    par.Value = value
                    cmd.Parameters.Add(par)
                    names.Add(If(Provider = ProviderName.Sql, par.ParameterName, "?"))
                Next
                cmd.CommandText = String.Format(sql, names.ToArray())
                Return cmd.ExecuteScalar()
            End Using
        Finally
            If Not wasOpen Then CloseConnection()
        End Try
    End Function

End Class
