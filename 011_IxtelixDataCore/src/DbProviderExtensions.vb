' Builds ADO.NET objects for a provider chosen through the ProviderName enum and runs SQL through
' them, so callers work only with the provider-neutral System.Data.Common types. Each factory
' function maps the enum to an invariant name and obtains a DbProviderFactory through
' GetFactorySafe. When that name is not registered, GetFactorySafe falls back to the built-in
' SqlClient, ODBC and OleDb factories, and creation failures are wrapped in
' InvalidOperationException. ExecuteNonQuery, ExecuteScalar and ExecuteReader open a closed
' connection and build their command through the private CreateCommand. The first two also run
' inside a transaction of their own when the caller passes none. The remaining functions read
' typed values from a reader and produce diagnostic text about the runtime, the configuration and
' the provider registration.
Option Explicit On
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Selects the ADO.NET provider for every function in DbProviderExtensions. None (value 0) makes
''' the creator functions return Nothing and makes TestConnection fail with an ArgumentException.
''' </summary>
Public Enum ProviderName
    None

    ''' <summary>
    ''' "System.Data.SqlClient"
    ''' </summary>
    Sql
    ''' <summary>
    ''' "System.Data.Odbc"
    ''' </summary>
    Odbc
    ''' <summary>
    ''' "System.Data.OleDb"
    ''' </summary>
    OleDb
    ''' <summary>
    ''' "System.Data.OracleClient"
    ''' </summary>
    OracleClient

    ''' <summary>
    ''' Further names of the members above, as callers use them. "sqlClient" serves SqlClient
    ''' in VB (any case) and sqlClient in C#. SqlOdbc and SqlAnywhere go through ODBC (DSN).
    ''' </summary>
    [Default] = None
    ''' <summary>
    ''' Each alias shares the numeric value of its base member, so MsSql compares equal to Sql and
    ''' reaches the same Select Case branch in GetProviderName. No separate handling of aliases is
    ''' needed anywhere in the module.
    ''' </summary>
    Unknown = None
    sqlClient = Sql
    MsSql = Sql
    SqlServer = Sql
    SqlOdbc = Odbc
    SqlAnywhere = Odbc
End Enum

Public Module DbProviderExtensions

#Region "Private Helper Functions"

    ''' <summary>
    ''' Gibt den Provider Namen der Enum "ProviderName" zurück
    ''' </summary>
    ''' <param name="provider"></param>
    ''' <returns>Provider Name als String (System.Data..)</returns>
    Private Function GetProviderName(ByVal provider As ProviderName) As String
        ' Maps the enum to the invariant name that DbProviderFactories uses for lookup. Aliases
        ' resolve here automatically because they carry the same values.
        Select Case provider
            Case ProviderName.Sql
                Return "System.Data.SqlClient"
            Case ProviderName.Odbc
                Return "System.Data.Odbc"
            Case ProviderName.OleDb
                Return "System.Data.OleDb"
            Case ProviderName.OracleClient
                Return "System.Data.OracleClient"
            ' None, its aliases and any integer cast to ProviderName that matches no member give
            ' an empty string. The public creator functions test for it and return Nothing without
            ' asking a factory.
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Looks up the factory by invariant name first, so a provider registered in configuration
    ''' takes precedence. Only when that lookup throws are the in-box factory singletons for
    ''' SqlClient, ODBC and OleDb used instead.
    ''' </summary>
    Private Function GetFactorySafe(provider As ProviderName) As DbProviderFactory
        Dim name = GetProviderName(provider)

        Try
            Return DbProviderFactories.GetFactory(name)   ' wirft InvalidOperationException, wenn nicht registriert
        Catch
            If provider = ProviderName.Odbc Then
                Return OdbcFactory.Instance        ' .NET-Standard-Fallback
            End If

            If provider = ProviderName.Sql Then
                Return SqlClientFactory.Instance
            End If

            If provider = ProviderName.OleDb Then
                Return OleDbFactory.Instance
            End If

            ' OracleClient, and None with its empty name, have no fallback here, so the original
            ' lookup exception is rethrown with its stack trace and the calling function wraps it.
            Throw ' andere Provider haben keinen Fallback
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Testet eine Connection und returned ob der connectionString "funktioniert"
    ''' </summary>
    ''' <param name="provider">ProviderName</param>
    ''' <param name="connectionString">Die ConnectionString</param>
    ''' <returns>True or False</returns>
    <Extension()>
    Public Function TestConnection(ByVal provider As ProviderName, ByVal connectionString As String, ByRef connException As Exception) As Boolean
        ' Reports failure through the ByRef connException instead of throwing. On True it is
        ' Nothing; on False it holds the reason, whether that is a bad argument, a factory problem
        ' or the error from Open.
        Dim isOk As Boolean = False

        ' These inputs are checked before CreateDbConnection is called, because that function
        ' would return Nothing for them and the Using block would then have no connection to open.
        If provider = ProviderName.None Then
            connException = New ArgumentException("Es wurde kein Provider angegeben.", "provider")
            Return isOk
        End If

        If String.IsNullOrWhiteSpace(connectionString) Then
            connException = New ArgumentNullException("connectionString")
            Return isOk
        End If

        Try
            Using conn = DbProviderExtensions.CreateDbConnection(provider, connectionString)
                Try
                    conn.Open()
                    isOk = True
                    connException = Nothing
                Catch ex As Exception
                    isOk = False
                    connException = ex
                Finally
                    ' Closes the connection explicitly before the Using block disposes it. A
                    ' failed Open leaves the state other than Open, so in that case nothing is
                    ' closed here.
                    If conn.State = ConnectionState.Open Then conn.Close()
                End Try
            End Using

        Catch ex As Exception
            ' Receives the InvalidOperationException raised by CreateDbConnection, for example
            ' when no factory can be found or the provider's parser rejects the connection string.
            isOk = False
            connException = ex
        End Try


        Return isOk
    End Function

    ''' <summary>
    ''' Erstellt eine Rohe ADO.Net Connection innerhalb der Provider factory
    ''' <para>Benötigt </para>
    ''' <para><c>Imports System.Data.Common</c></para>
    ''' </summary>
    ''' <param name="provider">ProviderName</param>
    ''' <param name="connectionString">Der ConnectionString</param>
    ''' <returns></returns>
    <Extension()>
    Public Function CreateDbConnection(ByVal provider As ProviderName, ByVal connectionString As String) As DbConnection
        Dim prdName As String = GetProviderName(provider)

        ' An unmapped provider or a blank connection string returns Nothing rather than throwing,
        ' so every caller must check the result.
        If String.IsNullOrWhiteSpace(prdName) Then Return Nothing
        If String.IsNullOrWhiteSpace(connectionString) Then Return Nothing

        Dim dbc As DbConnection = Nothing

        Try
            dbc = DbProviderExtensions.GetFactorySafe(provider).CreateConnection
            ' Assigning the string lets the provider parse it at this point, so a malformed string
            ' fails here before any Open. The failure is wrapped below together with the provider
            ' name and the original message.
            dbc.ConnectionString = connectionString
        Catch ex As Exception
            If dbc IsNot Nothing Then dbc = Nothing
            Throw New InvalidOperationException($"CreateDbConnection - Fehler beim erstellen der Connection. ({prdName})" + vbCrLf + ex.Message, ex)
        End Try

        Return dbc
    End Function

    ''' <summary>
    ''' Erstellt einen DbConnectionStringBuilder
    ''' <para>Benötigt, als Kopfbereich</para>
    ''' <para><c>Imports System.Data.Common</c></para>
    ''' </summary>
    ''' <param name="provider">ProviderName</param>
    ''' <returns>DbConnectionStringBuilder</returns>
    <Extension()>
    Public Function CreateDbConnectionStringBuilder(ByVal provider As ProviderName) As DbConnectionStringBuilder
        ' Follows the same pattern as CreateDbConnection: an empty invariant name gives Nothing,
        ' and any factory failure becomes an InvalidOperationException with the cause as its inner
        ' exception.
        Dim prdName As String = GetProviderName(provider)

        If String.IsNullOrWhiteSpace(prdName) Then
            Return Nothing
        End If

        Dim dbConnstrBdr As DbConnectionStringBuilder = Nothing

        Try
            dbConnstrBdr = DbProviderExtensions.GetFactorySafe(provider).CreateConnectionStringBuilder
        Catch ex As Exception
            If dbConnstrBdr IsNot Nothing Then dbConnstrBdr = Nothing
            Throw New InvalidOperationException("CreateDbConnectionStringBuilder - Fehler beim erstellen des DbConnectionStringBuilders.", ex)
        End Try

        Return dbConnstrBdr
    End Function

    ''' <summary>
    ''' Erstellt einen DbCommand für den angegebenen Provider
    ''' <para>Benötigt, als Kopfbereich</para>
    ''' <para><c>Imports System.Data.Common</c></para>
    ''' </summary>
    ''' <param name="provider">ProviderName</param>
    ''' <returns>DbCommand or Nothing</returns>
    <Extension()>
    Public Function CreateDbCommand(ByVal provider As ProviderName) As DbCommand
        ' Returns a command with no text and no connection; the other overloads and CreateCommand
        ' fill these in.
        Dim prdName As String = GetProviderName(provider)

        If String.IsNullOrWhiteSpace(prdName) Then Return Nothing

        Dim dbc As DbCommand = Nothing

        Try
            dbc = DbProviderExtensions.GetFactorySafe(provider).CreateCommand
        Catch ex As Exception
            If dbc IsNot Nothing Then dbc = Nothing
            Throw New InvalidOperationException("CreateDbCommand - Fehler beim erstellen des DbCommands.", ex)
        End Try

        Return dbc
    End Function

    ''' <summary>
    ''' Erstellt einen DbCommand für den angegebenen Provider
    ''' <para>Benötigt, als Kopfbereich</para>
    ''' <para><c>Imports System.Data.Common</c></para>
    ''' </summary>
    ''' <param name="provider">ProviderName</param>
    ''' <param name="connection">Aktive DbConnection</param>
    ''' <returns>DbCommand or Nothing</returns>
    <Extension()>
    Public Function CreateDbCommand(ByVal provider As ProviderName, ByVal connection As DbConnection) As DbCommand
        Dim prdName As String = GetProviderName(provider)

        If String.IsNullOrWhiteSpace(prdName) Then Return Nothing
        ' A missing connection gives Nothing instead of a command that is not bound to any
        ' connection.
        If connection Is Nothing Then Return Nothing

        Dim dbc As DbCommand = Nothing

        Try
            dbc = DbProviderExtensions.GetFactorySafe(provider).CreateCommand
            dbc.Connection = connection
        Catch ex As Exception
            If dbc IsNot Nothing Then dbc = Nothing
            Throw New InvalidOperationException("CreateDbCommand - Fehler beim erstellen des DbCommands.", ex)
        End Try

        Return dbc
    End Function

    ''' <summary>
    ''' Erstellt einen DbCommand für den angegebenen Provider
    ''' <para>Benötigt, als Kopfbereich</para>
    ''' <para><c>Imports System.Data.Common</c></para>
    ''' </summary>
    ''' <param name="provider">ProviderName</param>
    ''' <param name="connection">Aktive DbConnection</param>
    ''' <param name="cmdTimeout">Timeout in Sekunden</param>
    ''' <returns>DbCommand or Nothing</returns>
    <Extension()>
    Public Function CreateDbCommand(ByVal provider As ProviderName, ByVal connection As DbConnection, ByVal cmdTimeout As Integer) As DbCommand
        Dim prdName As String = GetProviderName(provider)

        If String.IsNullOrWhiteSpace(prdName) Then Return Nothing
        If connection Is Nothing Then Return Nothing
        If cmdTimeout < 0 Then Throw New ArgumentException("Timeout darf nicht kleiner als 0 sein.")

        ' Reuses the connection overload; because provider and connection were checked above, the
        ' command comes back bound and only the timeout is added. A timeout of 0 is accepted and,
        ' under ADO.NET rules, means no time limit.
        Dim dbc As DbCommand = DbProviderExtensions.CreateDbCommand(provider, connection)

        dbc.CommandTimeout = cmdTimeout

        Return dbc
    End Function

    ''' <summary>
    ''' Erstellt einen DbDataAdapter für den angegebenen Provider
    ''' </summary>
    ''' <param name="provider">ProviderName</param>
    ''' <returns>DbdataAdapter or Nothing</returns>
    <Extension()>
    Public Function CreateDbDataAdapter(ByVal provider As ProviderName) As DbDataAdapter
        Dim prdName As String = GetProviderName(provider)

        If String.IsNullOrWhiteSpace(prdName) Then Return Nothing

        Dim dbcadap As DbDataAdapter = Nothing

        Try
            ' The adapter is created without any commands; the caller or a command builder must
            ' supply them.
            dbcadap = DbProviderExtensions.GetFactorySafe(provider).CreateDataAdapter
        Catch ex As Exception
            If dbcadap IsNot Nothing Then dbcadap = Nothing
            Throw New InvalidOperationException("CreateDbDataAdapter - Fehler beim erstellen des DbDataAdapters.", ex)
        End Try

        Return dbcadap
    End Function

    ''' <summary>
    ''' Spezieller DbCommandBuilder, der bei allen Data Providern die gemeinsamen API-Elemente des CommandBuilders enthält
    ''' </summary>
    ''' <param name="provider">ProviderName</param>
    ''' <param name="adap">Gültiger DbDataAdapter</param>
    ''' <returns>DbCommandBuilder or Nothing</returns>
    <Extension()>
    Public Function CreateDbCommandBuilder(ByVal provider As ProviderName, ByVal adap As DbDataAdapter) As DbCommandBuilder
        Dim prdName As String = GetProviderName(provider)

        If String.IsNullOrWhiteSpace(prdName) Then Return Nothing

        Dim dbcmdb As DbCommandBuilder = Nothing

        Try
            dbcmdb = DbProviderExtensions.GetFactorySafe(provider).CreateCommandBuilder
            ' Attaching the builder to the adapter lets it derive the insert, update and delete
            ' commands from the adapter's select command.
            dbcmdb.DataAdapter = adap
        Catch ex As Exception
            If dbcmdb IsNot Nothing Then dbcmdb = Nothing
            Throw New InvalidOperationException("CreateDbCommandBuilder - Fehler beim erstellen des DbCommandBuilders.", ex)
        End Try

        Return dbcmdb
    End Function

    ''' <summary>
    ''' Erstellt einen DbParameter
    ''' </summary>
    ''' <param name="provider"></param>
    ''' <returns>DbParameter or Nothing</returns>
    <Extension()>
    Public Function CreateDbParameter(ByVal provider As ProviderName) As DbParameter
        Dim prdName As String = GetProviderName(provider)

        If String.IsNullOrWhiteSpace(prdName) Then Return Nothing

        Dim dbp As DbParameter = Nothing

        Try
            ' Returns an untyped parameter; the caller sets its name, type and value, which must
            ' follow the placeholder style of the chosen provider.
            dbp = DbProviderExtensions.GetFactorySafe(provider).CreateParameter
        Catch ex As Exception
            If dbp IsNot Nothing Then dbp = Nothing
            Throw New InvalidOperationException("CreateDbParameter - Fehler beim erstellen des DbParameters.", ex)
        End Try

        Return dbp
    End Function

    ''' <summary>
    ''' Execute den SQL Command
    ''' </summary>
    ''' <param name="provider">Der Provider wie "System.Data.SqlClient" </param>
    ''' <param name="sqlStr">Der SQL-Statement Text</param>
    ''' <param name="conn">Die funktionierende SqlConnection.</param>
    ''' <param name="tx">Falls Transaktion vorhanden, sonst Nothing</param>
    ''' <param name="commandTimeout">Timeout in Sekunden</param>
    ''' <param name="parameters">SQLParameter Collection</param>
    ''' <returns>Anzahl der geänderten Datensätze</returns>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function ExecuteNonQuery(ByVal provider As ProviderName, ByVal sqlStr As String, ByVal conn As DbConnection, ByVal tx As DbTransaction, Optional ByVal commandTimeout As Integer = 30, Optional ByVal parameters As IEnumerable(Of DbParameter) = Nothing) As Integer
        ' Runs under MethodImplOptions.Synchronized. Because module members are Shared, the lock
        ' is taken on the module type, so ExecuteNonQuery, ExecuteScalar and ExecuteReader all run
        ' one call at a time across threads.
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then
            Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        End If

        If conn Is Nothing Then
            Throw New ArgumentNullException("conn")
        End If

        ' The state is captured before opening so that the Finally block can restore it. A
        ' connection passed in Closed (state 0, no Open flag) is opened here and closed again
        ' afterwards; one passed in Open stays open for the caller.
        Dim state As ConnectionState = conn.State
        If Not state.HasFlag(ConnectionState.Open) Then conn.Open()

        Dim currTrans As DbTransaction = tx

        ' Without a caller transaction, the statement runs in a transaction of its own, which is
        ' committed on success and rolled back on any error. A transaction supplied by the caller
        ' is neither committed nor rolled back here; that decision stays with the caller.
        If currTrans Is Nothing Then
            currTrans = conn.BeginTransaction()
        End If

        Dim retVal As Integer

        Try
            retVal = CreateCommand(provider, sqlStr, conn, currTrans, commandTimeout, parameters).ExecuteNonQuery()

            If tx Is Nothing Then
                currTrans.Commit()
            End If
        Catch ex As Exception
            If tx Is Nothing Then
                ' The rollback happens before the Finally block closes the connection, and the
                ' bare Throw keeps the original exception and its stack trace.
                currTrans.Rollback()
            End If
            Throw
        Finally
            If Not state.HasFlag(ConnectionState.Open) Then conn.Close()
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Execute den SQL Command
    ''' <para>NameSpace: System.Data.Common</para>
    ''' </summary>
    ''' <param name="provider">Der Provider wie "System.Data.SqlClient"</param>
    ''' <param name="sqlStr">Der SQL-Statement Text</param>
    ''' <param name="conn">Die funktionierende SqlConnection.</param>
    ''' <param name="tx">Falls Transaktion vorhanden, sonst Nothing</param>
    ''' <param name="commandTimeout">Timeout in Sekunden</param>
    ''' <param name="parameters">SQLParameter Collection</param>
    ''' <returns>Einen RetVal aus DbCommand.ExecuteScalar als Object Typ.</returns>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function ExecuteScalar(ByVal provider As ProviderName, ByVal sqlStr As String, ByVal conn As DbConnection, ByVal tx As DbTransaction, Optional ByVal commandTimeout As Integer = 30, Optional ByVal parameters As IEnumerable(Of DbParameter) = Nothing) As Object
        ' Uses the same validation, connection handling and transaction handling as
        ' ExecuteNonQuery. Only the command call differs: it returns the first column of the first
        ' row, and Nothing when no row comes back.
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then
            Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        End If

        If conn Is Nothing Then
            Throw New ArgumentNullException("conn")
        End If

        Dim state As ConnectionState = conn.State
        If Not state.HasFlag(ConnectionState.Open) Then conn.Open()

        Dim currTrans As DbTransaction = tx

        If currTrans Is Nothing Then
            currTrans = conn.BeginTransaction()
        End If

        Dim retVal As Object

        Try
            retVal = CreateCommand(provider, sqlStr, conn, currTrans, commandTimeout, parameters).ExecuteScalar()

            If tx Is Nothing Then
                currTrans.Commit()
            End If
        Catch ex As Exception
            If tx Is Nothing Then
                currTrans.Rollback()
            End If

            Throw
        Finally
            If Not state.HasFlag(ConnectionState.Open) Then conn.Close()
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Execute den SQL Command
    ''' <para>NameSpace: System.Data.Common</para>
    ''' </summary>
    ''' <param name="provider">Der Provider wie "System.Data.SqlClient"</param>
    ''' <param name="sqlStr">Der SQL-Statement Text</param>
    ''' <param name="conn">Die funktionierende SqlConnection.</param>
    ''' <param name="tx">Falls Transaktion vorhanden, sonst Nothing</param>
    ''' <param name="commandTimeout">Timeout in Sekunden</param>
    ''' <param name="parameters">SQLParameter Collection</param>
    ''' <returns>Einen DbDataReader</returns>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function ExecuteReader(ByVal provider As ProviderName, ByVal sqlStr As String, ByVal conn As DbConnection, ByVal tx As DbTransaction, Optional ByVal commandTimeout As Integer = 30, Optional ByVal parameters As IEnumerable(Of DbParameter) = Nothing) As DbDataReader
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then
            Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        End If

        If conn Is Nothing Then
            Throw New ArgumentNullException("conn")
        End If

        ' Unlike the other Execute functions, this one opens the connection if needed but never
        ' closes it and creates no transaction, because the returned reader still reads from that
        ' connection. The caller must dispose the reader and close the connection; tx is passed
        ' through unchanged, even when it is Nothing.
        Dim state As ConnectionState = conn.State
        If Not state.HasFlag(ConnectionState.Open) Then conn.Open()

        Try
            Return CreateCommand(provider, sqlStr, conn, tx, commandTimeout, parameters).ExecuteReader()
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Erstellt ein Command Object
    ''' </summary>
    ''' <param name="provider"></param>
    ''' <param name="sqlStr">Der SQL-Statement Text</param>
    ''' <param name="conn">Die funktionierende SqlConnection.</param>
    ''' <param name="transaction"></param>
    ''' <param name="commandTimeout">Timeout in Sekunden</param>
    ''' <param name="parameters">SQLParameter Collection</param>
    ''' <returns></returns>
    Private Function CreateCommand(ByVal provider As ProviderName, ByVal sqlStr As String, ByVal conn As DbConnection, ByVal transaction As DbTransaction, Optional ByVal commandTimeout As Integer = 30, Optional parameters As IEnumerable(Of DbParameter) = Nothing) As DbCommand
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then
            Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        End If

        If conn Is Nothing Then
            Throw New ArgumentNullException("conn")
        End If

        ' The command comes from the connection overload of CreateDbCommand, so it is already
        ' bound to conn before the transaction and the text are set.
        Dim com As DbCommand = DbProviderExtensions.CreateDbCommand(provider, conn)

        com.Transaction = transaction
        com.CommandText = sqlStr

        ' Parameters are added in enumeration order. With ODBC and OleDb, whose ? placeholders
        ' bind by position, that order must match the SQL text.
        If parameters IsNot Nothing Then
            For Each dbp In parameters
                com.Parameters.Add(dbp)
            Next
        End If

        ' The timeout comes straight from the Execute functions, where it defaults to 30 seconds.
        com.CommandTimeout = commandTimeout

        Return com
    End Function

    ''' <summary>
    ''' Gibt einen Integer
    ''' </summary>
    ''' <param name="reader">DbDataReader</param>
    ''' <param name="ordinal">Spaltenindex</param>
    ''' <returns>Integer</returns>
    Public Function GetSqlInt32(ByVal reader As DbDataReader, ByVal ordinal As Integer) As Integer
        ' DBNull reads as 0, so a stored zero and a missing value look the same to the caller.
        ' Other values go through CInt: an Int64 of 42 gives 42, a Decimal of 2.5 gives 2 by
        ' banker's rounding, and a string "7" gives 7. Values out of Integer range, unconvertible
        ' values and bad ordinals are all wrapped in InvalidOperationException.
        If reader Is Nothing Then
            Throw New ArgumentNullException("reader")
        End If

        Try
            If reader.IsDBNull(ordinal) Then Return 0

            Return CInt(reader.GetValue(ordinal))
        Catch ex As Exception
            Throw New InvalidOperationException($"GetSqlInt32 - Error: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Gibt einen String
    ''' </summary>
    ''' <param name="reader">DbDataReader</param>
    ''' <param name="ordinal">Spaltenindex</param>
    ''' <returns>String</returns>
    Public Function GetSqlString(ByVal reader As DbDataReader, ByVal ordinal As Integer) As String
        ' DBNull reads as an empty string. GetString reads the column as a string without
        ' converting other types, so a provider error on a non-text column, like an invalid
        ' ordinal, arrives wrapped in InvalidOperationException.
        If reader Is Nothing Then
            Throw New ArgumentNullException("reader")
        End If

        Try
            If reader.IsDBNull(ordinal) Then Return ""
            Return reader.GetString(ordinal)
        Catch ex As Exception
            Throw New InvalidOperationException($"GetSqlString - Error: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Collects diagnostic text line by line: the runtime versions, which configuration file the
    ''' AppDomain uses and whether it exists, a probe AppSetting, the registered ODBC and SqlClient
    ''' factories, and the process bitness, which matters for ODBC because drivers and DSNs must
    ''' match the process architecture.
    ''' </summary>
    Public Function DumpConfigAndFactories() As String
        Dim sb = New StringBuilder()

        sb.AppendLine("CLR: " & RuntimeEnvironment.GetSystemVersion())
        sb.AppendLine(".NET: " & RuntimeInformation.FrameworkDescription)

        ' Welche Config-Datei greift?
        Dim cfg = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        sb.AppendLine("Config-Datei: " & cfg & " (exists: " & File.Exists(cfg) & ")")

        ' Kontroll-Wert aus irgendeinem AppSetting (zeigt, ob Redirect-Datei geladen wird)
        Dim probe = ConfigurationManager.AppSettings("ConfigProbe")
        ' AppSettings returns Nothing for an absent key, so the placeholder appears when the probe
        ' value is not set. This shows whether the expected configuration file's settings were
        ' actually loaded.
        sb.AppendLine("AppSettings('ConfigProbe') = " & If(probe, "<null>"))

        ' Alle ODBC/SqlClient-Factories auflisten
        sb.AppendLine("DbProviderFactories:")

        Dim tbl As DataTable

        Try
            tbl = DbProviderFactories.GetFactoryClasses()

            For Each r As DataRow In tbl.Rows
                Dim invariant = CStr(r("InvariantName"))

                ' Contains is case-sensitive, so "System.Data.Odbc" and "System.Data.SqlClient"
                ' match while OleDb and all other providers are left out of the list.
                If invariant.Contains("Odbc") OrElse invariant.Contains("SqlClient") Then
                    sb.AppendLine($"  {invariant} -> {r("AssemblyQualifiedName")}")
                End If
            Next
        Catch ex As Exception
            ' A failing factory table, for example one caused by a broken DbProviderFactories
            ' configuration section, is reported as text so that the rest of the dump is still
            ' produced.
            sb.AppendLine("  (GetFactoryClasses fehlgeschlagen) " & ex.Message)
        End Try

        ' Bitness/Prozess
        sb.AppendLine("Prozess-Bitness: " & If(Environment.Is64BitProcess, "x64", "x86"))

        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Checks the registration with DbProviderFactories.GetFactory directly rather than through
    ''' GetFactorySafe, so a provider that works only through the in-box fallback still reports
    ''' FEHLT. Only for ODBC is the fallback's availability added, and the text then returns early
    ''' without trying a connection.
    ''' </summary>
    <Extension()>
    Public Function ProbeProvider(ByVal provider As ProviderName, Optional ByVal connectionString As String = Nothing) As String
        Dim sb = New StringBuilder()
        Dim invariant = GetProviderName(provider)

        sb.AppendLine("Provider: " & invariant)

        Try
            ' For None the invariant name is empty, so this lookup fails and the report ends after
            ' the FEHLT line.
            Dim f = DbProviderFactories.GetFactory(invariant)
            sb.AppendLine("Factory: OK (" & f.GetType().FullName & ")")
        Catch ex As Exception
            sb.AppendLine("Factory: FEHLT - " & ex.Message)

            If provider = ProviderName.Odbc Then
                Try
                    Dim f2 = OdbcFactory.Instance
                    sb.AppendLine("Fallback OdbcFactory.Instance: verfügbar")
                Catch
                    sb.AppendLine("Fallback OdbcFactory.Instance: nicht verfügbar")
                End Try
            End If

            Return sb.ToString()
        End Try

        ' The open test runs only when a connection string is given, and it goes through
        ' CreateDbConnection and therefore GetFactorySafe. Using disposes the connection, and any
        ' error, including a wrapped creation error, is appended to the text instead of being
        ' thrown.
        If Not String.IsNullOrWhiteSpace(connectionString) Then
            Try
                Using cn = DbProviderExtensions.CreateDbConnection(provider, connectionString)
                    cn.Open()
                    sb.AppendLine("Open(): OK")
                End Using
            Catch ex As Exception
                sb.AppendLine("Open(): FEHLER - " & ex.Message)
            End Try
        End If

        Return sb.ToString()
    End Function

End Module
