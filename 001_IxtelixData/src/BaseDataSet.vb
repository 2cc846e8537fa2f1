#Region " Using "

Imports System.Text
Imports System.IO
Imports System.ComponentModel
Imports Entity.DBShema
Imports System.Configuration

Imports Ixtelix.Data.Info
Imports Ixtelix.Data.Core
Imports System.Globalization

#End Region

''' <summary>
''' Liefert Funktionen zum Lesen und Schreiben von Tabelleninhalten.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class BaseDataSet
    Implements INotifyPropertyChanged, INotifyPropertyChanging, IDisposable

#Region " Private(n) "

#Region " Members "

    ''' <summary>
    ''' Set to True at the end of Dispose(Boolean) whatever the disposing argument was, so later
    ''' Dispose calls skip the cleanup block and IsDisposed reports True.
    ''' </summary>
    Private disposedValue As Boolean = False ' Dient zur Erkennung redundanter Aufrufe.
    'Wird für die Anzeige verwendet und kann zur Laufzeit geändert werden
    Private _sysDBInfo As SysDBInfo

    'DB-Verwaltung
    Private _ProviderName As Ixtelix.Data.Core.ProviderName
    ''' <summary>
    ''' Only SetConnection assigns this, after the new connection has been validated; it is compared
    ''' case-insensitively, so a string that differs only in letter case counts as unchanged.
    ''' </summary>
    Private _connectionString As String
    ''' <summary>
    ''' Taken from SysDBInfo.Connection in SetConnection and handed to every adapter call;
    ''' CloseConnection only closes it, while SetConnection and Dispose also dispose it.
    ''' </summary>
    Private _conn As System.Data.Common.DbConnection
    ''' <summary>
    ''' Set by BeginTransaction and cleared by CommitTransaction and RollbackTransaction; while it
    ''' is set, CloseConnection throws, and every query and store call enlists in it.
    ''' </summary>
    Private _transaction As System.Data.Common.DbTransaction
    ''' <summary>
    ''' Created lazily by the DS property and disposed and set to Nothing by DestroyDS, so DS always
    ''' hands out a usable DataSet.
    ''' </summary>
    Private _ds As System.Data.DataSet
    ''' <summary>
    ''' Makes DestroyDS run only once per DataSet; the DS getter sets it back to False whenever it
    ''' creates a new DataSet.
    ''' </summary>
    Private isDsDestroyed As Boolean
    ''' <summary>
    ''' Decided by SetConnection from SysDBInfo.DBAppType; while True, CreateTableFromSchemaCore
    ''' converts Guid columns of new tables with ChangeGuidToStringCol.
    ''' </summary>
    Private isAnywhereDB As Boolean

    'DBDF-Verwaltung
    Private _DbdfFilePath As String
    ''' <summary>
    ''' Reloaded by LoadDbdfFile from a path or a byte array; Nothing when no file or content was
    ''' given.
    ''' </summary>
    Private _dbdfFile As DBDefinitionFile
    ''' <summary>
    ''' Cache for DbdfVersion; every LoadDbdfFile call resets it so the version is read again from
    ''' the newly loaded file.
    ''' </summary>
    Private _dbdfVersion As DBVersion

#End Region

#End Region

    ''' <summary>
    ''' Looked up by schema name in CreateTableFromSchemaCore to get the XML schema text of a table;
    ''' a Nothing value makes table creation throw.
    ''' </summary>
    Protected MustOverride ReadOnly Property RMTableSchemas As Resources.ResourceManager
    ''' <summary>
    ''' Holds the SQL texts under keys of the form table name, underscore, statement type (for
    ''' example "Orders_Fill"); Fill, Store and the other SQL paths throw or fail without it.
    ''' </summary>
    Protected MustOverride ReadOnly Property RMSqlStrings As Resources.ResourceManager

    ''' <summary>
    ''' Provider-specific hook used by the private FillTable; connection and transaction come in as
    ''' Object, so the derived class must cast them to its own provider types.
    ''' </summary>
    Protected MustOverride Function LoadFromTable(dt As DataTable, sql As String, conn As Object, tx As Object, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataTable
    Protected MustOverride Function LoadFromTable(ds As DataSet, tableName As String, sql As String, conn As Object, tx As Object, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataSet
    ''' <summary>
    ''' sourceIdx is the zero-based number of the store statement currently running, as counted by
    ''' StoreTableCore.
    ''' </summary>
    Protected MustOverride Function StoreTable(dataTable As DataTable, sql As String, conflictOption As ConflictOption, conn As Object, tx As Object, sourceIdx As Integer) As Boolean
    ''' <summary>
    ''' Used by DeleteRow and DeleteRows with the current connection and transaction; the result is
    ''' the number of affected rows.
    ''' </summary>
    Protected MustOverride Function ExecuteNonQuery(sqlStr As String, conn As Object, tx As Object, commandTimeout As Integer) As Integer
    Protected MustOverride Function ExecuteScalar(sqlStr As String, conn As Object, tx As Object, commandTimeout As Integer) As Object

#Region " New "

    ''' <summary>
    ''' No connection exists after construction; SetConnection must run before any query, fill or
    ''' store call.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
        'Hier gibt es nichts zu tun....
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property ProviderName As Ixtelix.Data.Core.ProviderName
        Get
            Return _ProviderName
        End Get
    End Property

    Public ReadOnly Property ConnectionString As String
        Get
            Return _connectionString
        End Get
    End Property

    Public ReadOnly Property Connection As System.Data.Common.DbConnection
        Get
            Return _conn
        End Get
    End Property

    Public ReadOnly Property IsConnectionOpen As Boolean
        Get
            ' Reports False instead of throwing when no connection has been set yet.
            If Connection Is Nothing Then
                Return False
            Else
                ' HasFlag is used because State is a flag enumeration; Open combined with another
                ' flag still counts as open.
                Return Connection.State.HasFlag(ConnectionState.Open)
            End If
        End Get
    End Property

    Public ReadOnly Property Transaction As System.Data.Common.DbTransaction
        Get
            Return _transaction
        End Get
    End Property

    Public ReadOnly Property SysDBInfo As SysDBInfo
        Get
            Return _sysDBInfo
        End Get
    End Property

    ''' <summary>
    ''' Created on first access with the invariant culture, so string comparison and sorting in the
    ''' DataSet do not depend on the machine's culture settings.
    ''' </summary>
    Protected Friend ReadOnly Property DS As System.Data.DataSet
        Get

            If _ds Is Nothing Then
                ' Clearing isDsDestroyed here lets DestroyDS run again for this new DataSet.
                _ds = New System.Data.DataSet() With {.Locale = CultureInfo.InvariantCulture}
                isDsDestroyed = False
            End If

            Return _ds

        End Get
    End Property

    Friend ReadOnly Property DataHelper As DataHelper
        Get
            ' One shared DataHelper instance receives the table-loaded and table-cleared
            ' notifications from every BaseDataSet.
            Return DataHelper.Instance
        End Get
    End Property

#End Region

#Region " Methods "

#Region " DB-Functions "

    ''' <summary>
    ''' Verbindungsdaten und DB-Provider setzen.
    ''' </summary>
    ''' <param name="provider">DB-Provider</param>
    ''' <param name="connString">ADO.Net-Connectionstring</param>
    ''' <param name="dbMigOptions">DBMigrationOptions</param>
    ''' <returns>True wenn die Verbindung Gültig ist.</returns>
    ''' <remarks></remarks>
    Public Function SetConnection(ByVal provider As Ixtelix.Data.Core.ProviderName, ByVal connString As String, ByVal dbMigOptions As DBMigrationOptions) As Boolean

        ' An empty provider or blank connection string is rejected before any state is touched.
        If provider = Ixtelix.Data.Core.ProviderName.None Then Throw New ArgumentException("Es wurde kein Provider angegeben.", "provider")
        If String.IsNullOrWhiteSpace(connString) Then Throw New ArgumentNullException("connString")

        'Wenn der Connectionstring immer noch der selbe ist, dann gibt es nichts zu tun!
        If _sysDBInfo IsNot Nothing AndAlso ProviderName = provider AndAlso String.Equals(ConnectionString, connString, StringComparison.InvariantCultureIgnoreCase) Then
            ' Returns without logging, migration or events when the same provider and connection
            ' string are already active and validated; DS and the connection stay as they are.
            Return True
        End If

        ' The log file is created per call and deleted first, so it only holds the trace of the
        ' latest connection change.
        With Ixtelix.Core.Logging.SimpleLogger.Log
            'Trace Logger erzeugen
            .FileName = Ixtelix.Core.Logging.SimpleLogger.CreateFileName("BaseDataSet.SetConnection", True, True)
            'Alte Logdatei löschen
            .DeleteLog()

            Try
                .Info("=== CONFIG/FACTORIES-DUMP BEGIN ===")
                .Info(DbProviderExtensions.DumpConfigAndFactories())
                ' The provider probe opens a real test connection only when the app setting
                ' DbDiag.OpenTest is "true" (any case); otherwise it is called with Nothing and no
                ' connection string is used.
                If String.Equals(ConfigurationManager.AppSettings("DbDiag.OpenTest"), "true", StringComparison.OrdinalIgnoreCase) Then
                    .Info(provider.ProbeProvider(connString))
                Else
                    .Info(provider.ProbeProvider(Nothing))
                End If
                .Info("=== CONFIG/FACTORIES-DUMP END ===")

                Dim oldProvider As Ixtelix.Data.Core.ProviderName = Me.ProviderName
                Dim oldConString As String = Me.ConnectionString
                ' Carries old and new provider and connection string; handlers of
                ' ConnectionStringChanging can set Cancel on this same instance.
                Dim e As New ConnectionStringEventArgs(oldProvider, oldConString, provider, connString)

                OnConnectionStringChanging(e)

                ' A cancelled change returns False before anything is torn down, so the current
                ' connection and SysDBInfo remain usable.
                If e.Cancel Then
                    Return False
                End If

                ' From here on the old state is dropped: if any later step fails, _sysDBInfo stays
                ' Nothing while ProviderName and ConnectionString still show the old values, so a
                ' retry with the same values does not hit the early return.
                _sysDBInfo?.Dispose()
                _sysDBInfo = Nothing

                If _conn IsNot Nothing Then
                    ' CloseConnection throws while a transaction is pending; the Catch block logs
                    ' that and rethrows, so a connection switch needs a committed or rolled back
                    ' transaction.
                    CloseConnection()
                End If

                ' Runs before the new SysDBInfo is created; a False result stops the switch and
                ' returns False.
                If Not CheckAndMigrateDB(provider.ToString(), connString, dbMigOptions) Then
                    Return False
                End If

                _sysDBInfo = New SysDBInfo(provider, connString)
                ' An invalid connection is disposed and discarded so no half-set SysDBInfo
                ' remains.
                If Not _sysDBInfo.ConnectionIsValid Then
                    _sysDBInfo.Dispose()
                    _sysDBInfo = Nothing
                    Return False
                End If

                ' Must be set before DestroyDS recreates tables, because CreateTableFromSchemaCore
                ' reads it to decide on the Guid-to-string conversion.
                isAnywhereDB = (_sysDBInfo.DBAppType = DBAppType.Anywhere)

                'ProviderName übernehmen
                If Not (ProviderName = provider) Then
                    ' Changing and Changed are raised only when the provider really differs.
                    OnPropertyChanging("ProviderName")
                    _ProviderName = provider
                    OnPropertyChanged("ProviderName")
                End If

                'Connectionstring übernehmen
                If Not (String.Equals(ConnectionString, connString, StringComparison.InvariantCultureIgnoreCase)) Then
                    ' Changing and Changed are raised only when the connection string differs
                    ' ignoring case.
                    OnPropertyChanging("ConnectionString")
                    _connectionString = connString
                    OnPropertyChanged("ConnectionString")
                End If

                ' Raised before the old connection is disposed so listeners can still see the old
                ' instance.
                OnPropertyChanging("Connection")

                If _conn IsNot Nothing Then
                    ' The old connection was already closed above, so disposing it only releases
                    ' resources.
                    _conn.Dispose()
                    _conn = Nothing
                End If
                ' The connection is taken over closed; OpenConnection and BeginTransaction open it
                ' on demand.
                _sysDBInfo.CloseConnection()
                _conn = _sysDBInfo.Connection

                'DS löschen, denn er wird wieder neu erstellt falls gebraucht.
                DestroyDS()

                ' DS has been destroyed by now, so listeners reacting to the new connection get a
                ' fresh DataSet on next access.
                OnPropertyChanged("Connection")

                ' Passes the values captured before the change and the now current property values
                ' as a new event args object.
                OnConnectionStringChanged(oldProvider, oldConString, Me.ProviderName, Me.ConnectionString)

                Return True

            Catch ex As System.Exception
                ' Logged as fatal and rethrown with the original stack.
                .Fatal(ex)
                Throw
            End Try
        End With

    End Function

    ''' <summary>
    ''' Shortcut that runs the statement on the current connection and inside the current
    ''' transaction, if one exists.
    ''' </summary>
    Friend Function ExecuteScalar(sqlStr As String, Optional commandTimeout As Integer = 120) As Object
        Return ExecuteScalar(sqlStr, _conn, _transaction, commandTimeout)
    End Function

    Friend Function ExecuteNonQuery(sqlStr As String, Optional commandTimeout As Integer = 120) As Integer
        Return ExecuteNonQuery(sqlStr, _conn, _transaction, commandTimeout)
    End Function

    ''' <summary>
    ''' Dispatches on ProviderName and casts connection and transaction to that provider's types; a
    ''' Nothing transaction is cast to Nothing and the reader runs without one.
    ''' </summary>
    Public Function ExecuteReader(sqlStr As String, Optional commandTimeout As Integer = 120) As System.Data.Common.DbDataReader

        Select Case ProviderName
            Case Ixtelix.Data.Core.ProviderName.SqlClient
                Return Ixtelix.DataAdapter.SqlAdapter.ExecuteReader(sqlStr, DirectCast(_conn, SqlClient.SqlConnection), DirectCast(_transaction, SqlClient.SqlTransaction), commandTimeout, Nothing)
            Case Ixtelix.Data.Core.ProviderName.Odbc
                Return Ixtelix.DataAdapter.OdbcAdapter.ExecuteReader(sqlStr, DirectCast(_conn, Odbc.OdbcConnection), DirectCast(_transaction, Odbc.OdbcTransaction), commandTimeout, Nothing)
            Case Ixtelix.Data.Core.ProviderName.OleDb
                Return Ixtelix.DataAdapter.OleDbAdapter.ExecuteReader(sqlStr, DirectCast(_conn, OleDb.OleDbConnection), DirectCast(_transaction, OleDb.OleDbTransaction), commandTimeout, Nothing)
            ' Reached only for provider values other than the three handled ones, including None
            ' before SetConnection has run.
            Case Else
                Throw New InvalidOperationException("ExecuteReader: Unbekannter Provider")
        End Select

    End Function

    ''' <summary>
    ''' Public variant that calls the provider adapters directly with the current connection and
    ''' transaction instead of going through the overridable LoadFromTable.
    ''' </summary>
    Public Function LoadFromTable(dt As DataTable, sql As String, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataTable

        Select Case ProviderName
            Case Ixtelix.Data.Core.ProviderName.SqlClient
                Return Ixtelix.DataAdapter.SqlAdapter.LoadFromTable(dt, sql, DirectCast(_conn, SqlClient.SqlConnection), DirectCast(_transaction, SqlClient.SqlTransaction), missingSchemaAction, acceptChanges)
            Case Ixtelix.Data.Core.ProviderName.Odbc
                Return Ixtelix.DataAdapter.OdbcAdapter.LoadFromTable(dt, sql, DirectCast(_conn, Odbc.OdbcConnection), DirectCast(_transaction, Odbc.OdbcTransaction), missingSchemaAction, acceptChanges)
            Case Ixtelix.Data.Core.ProviderName.OleDb
                Return Ixtelix.DataAdapter.OleDbAdapter.LoadFromTable(dt, sql, DirectCast(_conn, OleDb.OleDbConnection), DirectCast(_transaction, OleDb.OleDbTransaction), missingSchemaAction, acceptChanges)
            Case Else
                Throw New InvalidOperationException("ExecuteReader: Unbekannter Provider")
        End Select

    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing while no provider or connection string has been set.
    ''' </summary>
    Protected Function CreateDbConnection() As System.Data.Common.DbConnection

        If ProviderName = Ixtelix.Data.Core.ProviderName.None Then Return Nothing
        If String.IsNullOrWhiteSpace(ConnectionString) Then Return Nothing

        Return DbProviderExtensions.CreateDbConnection(ProviderName, ConnectionString)

    End Function

    ''' <summary>
    ''' A table that already exists under dataTableName is returned as is, so its schema is built
    ''' only once per DataSet.
    ''' </summary>
    Protected Friend Function CreateTableFromSchema(dataTableName As String, tableName As String) As DataTable

        If String.IsNullOrWhiteSpace(dataTableName) Then Throw New ArgumentNullException("dataTableName")
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")

        If DS.Tables(dataTableName) Is Nothing Then
            DS.Tables.Add(CreateTableFromSchemaCore(dataTableName, tableName))
        End If

        Return DS.Tables(dataTableName)

    End Function

    ''' <summary>
    ''' Ensures the table exists, optionally marks it for reload, then loads it through the private
    ''' FillTable.
    ''' </summary>
    Friend Function FillTable(instanceId As Guid, dataTableName As String, tableName As String, args As Object(), reload As Boolean, filterString As String, noRaiseEvents As Boolean, notClearDt As Boolean) As Boolean

        If instanceId = Guid.Empty Then Throw New ArgumentNullException("instanceId")
        If String.IsNullOrWhiteSpace(dataTableName) Then Throw New ArgumentNullException("dataTableName")
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")

        If DS.Tables(dataTableName) Is Nothing Then CreateTableFromSchema(dataTableName, tableName)

        ' reload only ever sets the state to True; with reload False, loading depends on a state
        ' set earlier, for example by ClearAllDataTables.
        If reload Then
            TableReloadStateStore.SetTableReloadState(dataTableName, filterString, reload)
        End If

        Return FillTable(instanceId, dataTableName, args, tableName, filterString, noRaiseEvents, notClearDt)

    End Function

    ''' <summary>
    ''' Builds an empty DataTable from the XML schema string stored under schemaName and, if needed,
    ''' renames it to dataTableName.
    ''' </summary>
    Private Function CreateTableFromSchemaCore(dataTableName As String, schemaName As String) As DataTable
        If String.IsNullOrWhiteSpace(dataTableName) Then Throw New ArgumentNullException("dataTableName")
        If String.IsNullOrWhiteSpace(schemaName) Then Throw New ArgumentNullException("schemaName")
        If RMTableSchemas Is Nothing Then Throw New InvalidOperationException("Es wurde kein ResourceManager mit den Tabellen-Schemas angegeben!")
        Dim res As DataTable
        Using tmpTable As New DataTable(schemaName) With {.Locale = CultureInfo.InvariantCulture}
            Using stream As New MemoryStream
                Dim ts = RMTableSchemas.GetString(schemaName, CultureInfo.InvariantCulture)
                ' A missing resource key gives Nothing and an empty value gives an empty string;
                ' both cases throw.
                If ts Is Nothing OrElse String.IsNullOrEmpty(ts) Then Throw New InvalidOperationException("Schema für die Tabelle wurde nicht gefunden!")
                Dim enc = System.Text.Encoding.UTF8
                ' The schema text is written as UTF-8 and the stream rewound so ReadXmlSchema
                ' reads it from the first byte.
                stream.Write(enc.GetBytes(ts), 0, enc.GetBytes(ts).Length)
                stream.Seek(0, SeekOrigin.Begin)

                tmpTable.ReadXmlSchema(stream)
                ' One schema can serve several tables: with dataTableName "OrdersEdit" and
                ' schemaName "Orders", a clone named "OrdersEdit" with the Orders columns is
                ' returned.
                If Not dataTableName = schemaName Then
                    Using tmpNewTable = tmpTable.Clone()
                        tmpNewTable.TableName = dataTableName
                        res = tmpNewTable
                    End Using
                Else
                    res = tmpTable
                End If
            End Using
        End Using
        ' Must run after the schema is read, because it changes the column types that
        ' ReadXmlSchema created.
        If isAnywhereDB Then
            res.ChangeGuidToStringCol()
        End If
        Return res
    End Function

    ''' <summary>
    ''' Loads the table only when TableReloadStateStore reports a pending reload for this table and
    ''' filter, and returns whether a load happened.
    ''' </summary>
    Private Function FillTable(instanceId As Guid, dataTableName As String, args As Object(), sqlName As String, filterString As String, noRaiseEvents As Boolean, notClearDt As Boolean) As Boolean

        If instanceId = Guid.Empty Then Throw New ArgumentNullException("instanceId")
        If RMSqlStrings Is Nothing Then Throw New InvalidOperationException("Es wurde kein RsourceManager mit den SQL-Strings angegeben!")
        If DS Is Nothing Then Throw New InvalidOperationException("DS ist nicht instanziert!")
        Dim dt = DS.Tables(dataTableName)
        If dt Is Nothing Then Throw New InvalidOperationException(String.Format("Table ""{0}"" not found!", dataTableName))

        ' The reload state is kept per table and filter string, so the same table with another
        ' filter is tracked separately.
        If TableReloadStateStore.GetTableReloadState(dataTableName, filterString) Then
            Dim msg As New System.Text.StringBuilder()
            If Not notClearDt Then
                ' With notClearDt the existing rows stay and the load adds to them; otherwise
                ' ClearDataTable empties the table first and throws if it still holds unsaved
                ' changes.
                If dt.Rows.Count > 0 Then ClearDataTable(dt, instanceId, sqlName, noRaiseEvents)
            End If

            msg.Append("FillTable: " & dataTableName)
            msg.Append(", Filterstring: " & filterString)

            ' MissingSchemaAction.Error makes the load fail when the query returns columns that
            ' the schema does not define; acceptChanges True leaves the loaded rows Unchanged.
            LoadFromTable(dt, GetSqlStatment(dt, sqlName, SqlStringTypes.Fill, args, filterString), _conn, _transaction, MissingSchemaAction.Error, True)
            ' Reset only after a successful load; if the load throws, the state stays True and the
            ' next call tries again.
            TableReloadStateStore.SetTableReloadState(dataTableName, filterString, False)

            msg.Append(", Count: " & dt.Rows.Count.ToString())

            ' Listeners learn about the load only when noRaiseEvents is False.
            If Not noRaiseEvents Then DataHelper.OnDataTableLoaded(Me, instanceId, dataTableName, sqlName, dt)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Empties a table only when it has no pending changes, then raises the cleared notification
    ''' unless suppressed.
    ''' </summary>
    Private Sub ClearDataTable(dt As DataTable, instanceId As Guid, sqlName As String, noRaiseEvents As Boolean)

        If dt Is Nothing Then Throw New ArgumentNullException("dt")

        ' Protects unsaved edits: callers must store or Reset the table before it can be cleared.
        If dt.HasChanges Then Throw New InvalidOperationException($"DataTabele ""{dt.TableName}"" kann nicht geleert werden, da noch Änderungen vorhanden sind!")

        dt.Clear()

        If Not noRaiseEvents Then DataHelper.OnDataTableCleared(Me, instanceId, dt.TableName, sqlName, dt)

    End Sub

    ''' <summary>
    ''' Returns False when the name is blank or another instance still uses the table, and True when
    ''' the table does not exist.
    ''' </summary>
    Protected Friend Function TryRemoveTable(instanceId As Guid, dataTableName As String, sqlName As String) As Boolean

        If instanceId = Guid.Empty Then Throw New ArgumentNullException("instanceId")
        If String.IsNullOrWhiteSpace(dataTableName) Then Return False

        ' Prevents one consumer from dropping a table that another registered instance is still
        ' using.
        If TableNameStore.IsDataTableInUse(instanceId, dataTableName) Then Return False 'Sicherstellen, dass die Tabelle nicht noch von einer anderen Quelle verwendet wird

        If DS Is Nothing Then Return False
        Dim dt = DS.Tables(dataTableName)

        If dt Is Nothing Then Return True

        Return TryRemoveTable(dt, instanceId, sqlName)

    End Function

    ''' <summary>
    ''' Removes a table only when the DataTableCollection allows it; otherwise returns False and
    ''' leaves the table and its store entries untouched.
    ''' </summary>
    Private Function TryRemoveTable(dataTable As DataTable, instanceId As Guid, sqlName As String) As Boolean

        If dataTable Is Nothing Then Throw New ArgumentNullException("dataTable")

        Dim res = False

        If DS IsNot Nothing AndAlso DS.Tables.CanRemove(dataTable) Then
            'Table aufräumen und das Leeren Event absetzen
            ClearDataTable(dataTable, instanceId, sqlName, False)

            Dim tableName = dataTable.TableName
            ' Store entries are removed together with the table so a later table of the same name
            ' starts with no leftover reload state or name entry.
            TableReloadStateStore.RemoveTableReloadState(tableName)
            TableNameStore.RemoveDataTableName(tableName)
            DS.Tables.Remove(dataTable)

            res = True
        End If

        Return res

    End Function

    ''' <summary>
    ''' Öffnet die Datenbankverbindung.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OpenConnection()

        ' Fails when SetConnection has not provided a connection yet.
        If Connection Is Nothing Then Throw New InvalidOperationException("Es wurden keine Verbindungs-Infos angegeben! Eigenschaft ""Connection""")

        ' Calling it on an already open connection does nothing, so callers can use it freely
        ' before each operation.
        If Not Connection.State.HasFlag(ConnectionState.Open) Then
            Connection.Open()
        End If

    End Sub

    ''' <summary>
    ''' Schließt die Datenbankverbindung.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CloseConnection()

        ' Does nothing without a connection; the open transaction check comes first so a pending
        ' transaction is never cut off by closing.
        If Connection IsNot Nothing Then
            If (Transaction IsNot Nothing) Then Throw New InvalidOperationException("Es gibt noch eine offene Transaction, führen Sie vorher Commit oder Rollback aus.")
            If Connection.State.HasFlag(ConnectionState.Open) Then
                Connection.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the connection first and starts the transaction from the runtime type of the
    ''' connection, not from ProviderName.
    ''' </summary>
    Public Sub BeginTransaction()

        OpenConnection()

        If TypeOf _conn Is SqlClient.SqlConnection Then
            With DirectCast(_conn, SqlClient.SqlConnection)
                _transaction = .BeginTransaction()
            End With
        ElseIf TypeOf _conn Is OleDb.OleDbConnection Then
            With DirectCast(_conn, OleDb.OleDbConnection)
                _transaction = .BeginTransaction()
            End With
        ElseIf TypeOf _conn Is Odbc.OdbcConnection Then
            With DirectCast(_conn, Odbc.OdbcConnection)
                _transaction = .BeginTransaction()
            End With
        Else
            ' _conn is not Nothing here because OpenConnection already threw in that case.
            Throw New InvalidOperationException(String.Format("Unbekannter Connection-Typ: {0}", _conn.GetType().Name))
        End If

    End Sub

    ''' <summary>
    ''' Commit der Datenbank-Transaction.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CommitTransaction()

        ' After commit the transaction is disposed and cleared, but the connection stays open;
        ' CloseConnection can be called afterwards.
        If _transaction Is Nothing Then Throw New InvalidOperationException("Es wurde keine Transaktion gestartet.")

        If TypeOf _transaction Is SqlClient.SqlTransaction Then
            Dim t As SqlClient.SqlTransaction = DirectCast(_transaction, SqlClient.SqlTransaction)
            t.Commit()
            t.Dispose()
            _transaction = Nothing
        ElseIf TypeOf _transaction Is OleDb.OleDbTransaction Then
            Dim t As OleDb.OleDbTransaction = DirectCast(_transaction, OleDb.OleDbTransaction)
            t.Commit()
            t.Dispose()
            _transaction = Nothing
        ElseIf TypeOf _transaction Is Odbc.OdbcTransaction Then
            Dim t As Odbc.OdbcTransaction = DirectCast(_transaction, Odbc.OdbcTransaction)
            t.Commit()
            t.Dispose()
            _transaction = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Rollback der Datenbank-Transaction.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RollbackTransaction()

        ' After rollback the transaction is disposed and cleared, but the connection stays open.
        If _transaction Is Nothing Then Throw New InvalidOperationException("Es wurde keine Transaktion gestartet.")

        If TypeOf _transaction Is SqlClient.SqlTransaction Then
            Dim t As SqlClient.SqlTransaction = DirectCast(_transaction, SqlClient.SqlTransaction)
            t.Rollback()
            t.Dispose()
            _transaction = Nothing
        ElseIf TypeOf _transaction Is OleDb.OleDbTransaction Then
            Dim t As OleDb.OleDbTransaction = DirectCast(_transaction, OleDb.OleDbTransaction)
            t.Rollback()
            t.Dispose()
            _transaction = Nothing
        ElseIf TypeOf _transaction Is Odbc.OdbcTransaction Then
            Dim t As Odbc.OdbcTransaction = DirectCast(_transaction, Odbc.OdbcTransaction)
            t.Rollback()
            t.Dispose()
            _transaction = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Die Tabelle in die Datenbank sichern.
    ''' </summary>
    ''' <param name="tableName">Tabellenname</param>
    ''' <param name="dataTableName"></param>
    ''' <param name="confilctOption">ConfilctOption</param>
    ''' <returns>Gibt True bei Erfolg zurück, falls bei Insert files wurde ein Update durchgeführt, wird eine Warning geloggt und ebenfalls True zurück gegeben. Bei Fehlern wird Fasle zurück gegeben.</returns>
    ''' <remarks></remarks>
    Protected Friend Function StoreTable(tableName As String, dataTableName As String, confilctOption As ConflictOption, withoutPrepareForPerformance As Boolean) As Boolean

        ' Looks up the DataTable by name in DS and stores it under the SQL names of tableName.
        If tableName Is Nothing OrElse String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        If dataTableName Is Nothing OrElse String.IsNullOrWhiteSpace(dataTableName) Then Throw New ArgumentNullException("dataTableName")

        If DS.Tables(dataTableName) Is Nothing Then Throw New ArgumentException(String.Format(CultureInfo.CurrentCulture, "Tabelle mit dem Namen ""{0}"" konnte nicht gefunden werden.", dataTableName), "dataTableName")
        If RMSqlStrings Is Nothing Then Throw New InvalidOperationException("Es wurde kein RsourceManager mit den SQL-Strings angegeben!")

        ' The ArgumentException above guarantees the lookup here returns a table.
        Return StoreTable(tableName, DS.Tables(dataTableName), confilctOption, withoutPrepareForPerformance)

    End Function

    ''' <summary>
    ''' Die angegebene Tabelle speichern.
    ''' </summary>
    ''' <param name="table">Tabelle</param>
    ''' <param name="tableName">Tabellenname</param>
    ''' <returns>Gibt True bei Erfolg zurück, falls bei Insert files wurde ein Update durchgeführt, wird eine Warning geloggt und ebenfalls True zurück gegeben. Bei Fehlern wird Fasle zurück gegeben.</returns>
    ''' <remarks></remarks>
    Protected Friend Function StoreTable(tableName As String, dataTable As DataTable, confilctOption As ConflictOption, withoutPrepareForPerformance As Boolean) As Boolean

        ' The thrown parameter name is "dataTableName", although the argument is the table itself.
        If tableName Is Nothing OrElse String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        If dataTable Is Nothing Then Throw New ArgumentNullException("dataTableName")
        If RMSqlStrings Is Nothing Then Throw New InvalidOperationException("Es wurde kein RsourceManager mit den SQL-Strings angegeben!")

        Dim res As Boolean

        Try

            ' A table without added, modified or deleted rows returns True with no database access
            ' and no AcceptChanges.
            If dataTable.GetChangedRows().Length <= 0 Then Return True

            ' Unless the caller already did it, copies the New-prefixed column values into their
            ' key columns before the rows are written.
            If Not withoutPrepareForPerformance Then
                PrepareRowItems(dataTable)
            End If

            res = StoreTableCore(tableName, dataTable, confilctOption)

            ' AcceptChanges runs only after every store statement succeeded; on False the rows
            ' keep their states so the store can be repeated.
            If res Then dataTable.AcceptChanges()

        Catch ex As Exception
            ' Rethrown unchanged; row states are not touched on failure.
            Throw
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Runs one or more store statements for a table, in the order of their resource keys.
    ''' </summary>
    Private Function StoreTableCore(tableName As String, table As DataTable, confilctOption As ConflictOption) As Boolean
        Try
            Dim res As Boolean

            If table Is Nothing Then Return True

            Dim sourceIdx = 1
            Dim sourceNot As String
            Dim useSourceNot = False
            ' First tries "<tableName>_Store"; if it is empty, numbered keys are used: for
            ' "Orders" that is "Orders1_Store", then "Orders2_Store" and so on.
            sourceNot = GetSqlStatment(tableName, SqlStringTypes.Store)
            If sourceNot = "" Then
                useSourceNot = True
                sourceNot = GetSqlStatment(tableName & sourceIdx.ToString(CultureInfo.InvariantCulture), SqlStringTypes.Store)
            End If
            ' Neither the plain key nor the first numbered key gave a statement.
            If sourceNot = "" Then Throw New InvalidOperationException("Es wurde kein SQL-Statement gefunden!")

            Do
                If useSourceNot Then
                    ' In numbered mode each statement gets a copy of the table so the row states
                    ' of the original stay intact for the next statement; sourceIdx - 1 turns the
                    ' key number into a zero-based index.
                    res = StoreTable(table.Copy(), sourceNot, confilctOption, _conn, _transaction, sourceIdx - 1)
                Else
                    res = StoreTable(table, sourceNot, confilctOption, _conn, _transaction, sourceIdx - 1)
                End If
                ' Stops at the first failing statement; writes of earlier statements stay in the
                ' database unless the caller rolls back its transaction.
                If Not res Then Return False
                sourceIdx += 1
                ' The next number is looked up in both modes, so after "Orders_Store" the loop
                ' also runs "Orders2_Store" if that key exists; the loop ends at the first missing
                ' or empty key.
                sourceNot = GetSqlStatment(tableName & sourceIdx.ToString(CultureInfo.InvariantCulture), SqlStringTypes.Store)
            Loop While sourceNot IsNot Nothing AndAlso Not sourceNot = ""

            Return True

        Catch ex As System.Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Works only on changed rows and does nothing for a Nothing table or when no row has changed.
    ''' </summary>
    Friend Sub PrepareRowItems(dataTable As DataTable)

        If dataTable Is Nothing Then Return

        Dim rows = dataTable.GetChangedRows()

        If rows Is Nothing OrElse Not rows.Length > 0 Then Return

        PrepareRowItems(dataTable, rows)

    End Sub

    ''' <summary>
    ''' Overridable hook before storing; the base version only copies New-prefixed values into their
    ''' key columns.
    ''' </summary>
    Protected Overridable Sub PrepareRowItems(dataTable As DataTable, dataRows As DataRow())

        If dataTable Is Nothing Then Throw New ArgumentNullException("dataTable")
        If dataRows Is Nothing Then Throw New ArgumentNullException("dataRows")

        If dataRows.Length > 0 Then
            RefreshKeyColumns(dataTable, dataRows)
        End If

    End Sub

    ''' <summary>
    ''' Detached and deleted rows are skipped because their current values cannot be written.
    ''' </summary>
    Protected Friend Shared Sub RefreshKeyColumns(dataTable As DataTable, dataRow As DataRow)

        If dataTable Is Nothing Then Throw New ArgumentNullException("dataTable")
        If dataRow Is Nothing Then Throw New ArgumentNullException("dataRow")

        If dataRow.RowState <> DataRowState.Detached AndAlso dataRow.RowState <> DataRowState.Deleted Then
            RefreshKeyColumns(dataTable, New DataRow() {dataRow})
        End If

    End Sub

    ''' <summary>
    ''' Select() without a filter returns the current rows in the table, so deleted rows are left
    ''' out.
    ''' </summary>
    Protected Friend Shared Sub RefreshKeyColumns(dataTable As DataTable)
        If dataTable Is Nothing Then Throw New ArgumentNullException("dataTable")

        If dataTable.Rows.Count = 0 Then Return

        RefreshKeyColumns(dataTable, dataTable.Select())

    End Sub

    ''' <summary>
    ''' Copies each "New&lt;Name&gt;" column into "&lt;Name&gt;": with columns Id and NewId, a row
    ''' holding Id 5 and NewId 7 ends up with Id 7.
    ''' </summary>
    Private Shared Sub RefreshKeyColumns(dataTable As DataTable, dataRows As DataRow())

        If dataTable Is Nothing Then Throw New ArgumentNullException("dataTable")
        If dataRows Is Nothing Then Throw New ArgumentNullException("dataRows")

        If dataRows.Length > 0 Then
            Dim newColName As String
            Dim origColName As String
            Dim colMapper As New Dictionary(Of String, String)
            For Each col As DataColumn In dataTable.Columns
                ' The prefix test ignores case, and a column named only "New" is skipped because
                ' the name must be longer than the prefix.
                If col.ColumnName.Length > Len("New") AndAlso col.ColumnName.Substring(0, Len("New")).ToUpperInvariant = "New".ToUpperInvariant Then
                    newColName = col.ColumnName
                    origColName = col.ColumnName.Substring(Len("New"))
                    'Nur für Spalten, die im Table auch vorhanden sind!
                    If dataTable.Columns(origColName) IsNot Nothing AndAlso dataTable.Columns(newColName) IsNot Nothing AndAlso Not colMapper.ContainsKey(origColName) Then
                        colMapper.Add(origColName, newColName)
                    End If
                End If
            Next
            'Nur wenn es Spalten gibt, macht es ein AddNew-Value
            If Not colMapper.Count = 0 Then
                For Each row As DataRow In dataRows
                    If row.RowState <> DataRowState.Detached AndAlso row.RowState <> DataRowState.Deleted Then
                        For Each item As KeyValuePair(Of String, String) In colMapper
                            ' Assigns only when the values differ, so rows whose key already
                            ' matches are not marked Modified.
                            If Not Object.Equals(row.Item(item.Key), row.Item(item.Value)) Then
                                row.Item(item.Key) = row.Item(item.Value)
                                Call row.EndEdit()
                            End If
                        Next
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Löscht die Daten, die über die ID-Spalte in der Tabelle definiert ist.
    ''' </summary>
    ''' <param name="tableName">Name der Tabelle</param>
    ''' <param name="args">Argumente des SQLFilter-Strings, dieser ist als Formatstring definiert, somit können hier die Parameter angegeben werden.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DeleteRows(tableName As String, args As Object()) As Integer
        ' Runs the "<tableName>_Delete" statement with the formatted args; a missing statement
        ' returns 0 without touching the database, otherwise the affected row count is returned.
        Dim sqlStr As String = GetSqlStatment(tableName, SqlStringTypes.Delete, args)
        If String.IsNullOrWhiteSpace(sqlStr) Then Return 0
        Return ExecuteNonQuery(sqlStr, _conn, _transaction, 120)
    End Function

    ''' <summary>
    ''' Soll eine Dataroe aus der Datenbank löscht.
    ''' </summary>
    ''' <param name="row">Dataroe aus der eine Datenbankzeile gelöscht werden die gelöscht werden soll.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DeleteRow(row As DataRow) As Boolean

        ' Nothing returns False; a detached row was never in the database, so it counts as
        ' deleted.
        If row Is Nothing Then Return False
        If row.RowState = DataRowState.Detached Then Return True

        Dim SqlStr As New StringBuilder
        Dim SqlStrCount As New StringBuilder

        Dim rows As Integer
        Dim SqlFilterStr As String
        Dim countSource As Integer
        Dim SourceStr As String

        'Nur löschen wenn es auch was gibt! 
        Dim cSources = DataAdapter.PropertyCollectionExtensions.GetSourceItems(row.Table.ExtendedProperties).Length
        For iSource As Integer = 0 To cSources - 1

            SqlStr.Clear()
            SqlStrCount.Clear()

            SqlFilterStr = CreateDelFilter(row, iSource)

            ' Sources without a key filter are skipped and not counted, so the result then becomes
            ' False.
            If Not String.IsNullOrWhiteSpace(SqlFilterStr) Then
                SourceStr = Ixtelix.DataAdapter.PropertyCollectionExtensions.GetSource(row.Table.ExtendedProperties, iSource)
                '-----  Sql Delete
                SqlStr.Append("DELETE FROM [" & SourceStr & "]")
                SqlStr.Append(" WHERE " & SqlFilterStr)
                '-----  Sql Count
                SqlStrCount.Append("SELECT Count(*) FROM [" & SourceStr & "]")
                SqlStrCount.Append(" WHERE " & SqlFilterStr)

                'Prüfen ob die Zeile auch da ist!
                rows = CInt(ExecuteScalar(SqlStrCount.ToString, _conn, Me.Transaction, 30))
                If rows = 1 Then
                    countSource += ExecuteNonQuery(SqlStr.ToString, _conn, Transaction, 30)
                ElseIf rows = 0 Then
                    'Zeile ist nicht mehr vorhanden, somit braucht sie nicht mehr gelöscht werden!
                    countSource += 1
                Else
                    Throw New InvalidOperationException(String.Format("DeleteRow: Löschen wurde nicht ausgeführt, da sonst mehr als eine Zeile ({0}) gelöscht worden wäre. Tabelle: {1}", rows, Ixtelix.DataAdapter.PropertyCollectionExtensions.GetSource(row.Table.ExtendedProperties, iSource)))
                End If
            End If
        Next

        ' With no sources at all, both values are 0 and the result is True.
        If countSource = cSources Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Builds "([col1] = value1) AND ([col2] = value2)" from the key columns, using each column's
    ''' database name for source srcIdx and formatting values by data type.
    ''' </summary>
    Private Shared Function CreateDelFilter(row As DataRow, srcIdx As Integer) As String

        If row Is Nothing Then Return ""

        Dim sqlwhere As New StringBuilder
        Dim pkCols = GetPKColumns(row.Table)
        If pkCols IsNot Nothing AndAlso pkCols.Length > 0 Then
            For Each col In pkCols
                If sqlwhere.Length > 0 Then sqlwhere.Append(" AND ")
                Dim val = row.Item(col)
                sqlwhere.Append("(")
                sqlwhere.Append("[" & DataAdapter.PropertyCollectionExtensions.GetSource(col.ExtendedProperties, srcIdx) & "]")
                sqlwhere.Append(" = ")
                sqlwhere.Append(Ixtelix.Core.SqlSringHelper.SqlGetValueString(val, col.DataType))
                sqlwhere.Append(")")
            Next
            Return sqlwhere.ToString()
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' A unique constraint whose name starts with "Old_PK" (any case) wins over the primary key;
    ''' Nothing is returned when neither exists.
    ''' </summary>
    Private Shared Function GetPKColumns(table As DataTable) As DataColumn()
        If table Is Nothing Then Throw New ArgumentNullException("table")

        For Each obj In table.Constraints
            If TypeOf obj Is UniqueConstraint Then
                Dim uc = DirectCast(obj, UniqueConstraint)
                If uc.ConstraintName.StartsWith("Old_PK", StringComparison.InvariantCultureIgnoreCase) Then
                    Return uc.Columns
                End If
            End If
        Next

        For Each obj In table.Constraints
            If TypeOf obj Is UniqueConstraint Then
                Dim uc = DirectCast(obj, UniqueConstraint)
                If uc.IsPrimaryKey Then
                    Return uc.Columns
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Löscht den Inhalt aller Tabellen, die in DS definiert sind.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub ClearAllDataTables(Optional ByVal force As Boolean = False)

        ' Marks every table for reload first, so the next FillTable loads each table again; no
        ' cleared notifications are raised here.
        If DS Is Nothing OrElse DS.Tables.Count = 0 Then Return

        TableReloadStateStore.SetTableReloadStateOverall(True)

        For Each dt As DataTable In DS.Tables
            If dt.Rows.Count > 0 Then
                ' Without force, the first table with pending changes throws, and tables cleared
                ' before it stay empty.
                If Not force AndAlso dt.HasChanges Then Throw New InvalidOperationException($"DataTabele ""{dt.TableName}"" kann nicht geleert werden, da noch Änderungen vorhanden sind!")
                dt.Clear()
            End If
        Next

    End Sub

    ''' <summary>
    ''' Zerstört den DS.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub DestroyDS()

        ' Second and later calls do nothing until DS creates a new DataSet.
        If isDsDestroyed Then Return

        ' Reset before the DataSet is disposed, then all table stores are cleared so no entry
        ' refers to a table of the old DataSet.
        RefCollectionUpdater.ResetRefCollectionUpdater()

        If _ds IsNot Nothing Then
            _ds.Dispose()
            _ds = Nothing
        End If
        TableReloadStateStore.ClearTableReloadState()
        TableIdStore.ClearTableIdStore()
        TableNameStore.ClearTableNameStore()

        ' Listeners run while isDsDestroyed is still False and _ds is Nothing; accessing DS from a
        ' handler creates a new DataSet.
        OnDSDestroyed()

        isDsDestroyed = True

    End Sub

    ''' <summary>
    ''' Setzt die Tabelle in den Ursprungszustand vor erfassung von Änderungen zurück.
    ''' </summary>
    ''' <param name="tableName">Tabellenname.</param>
    ''' <remarks>Dabei geht der Inhalt der Tabelle nicht verloren! Es werden nur die Zustände zurückgesetzt</remarks>
    Protected Friend Sub Reset(tableName As String)

        ' RejectChanges removes added rows and restores modified and deleted rows to their last
        ' accepted values.
        If tableName Is Nothing OrElse String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")

        If DS.Tables(tableName) Is Nothing Then Throw New ArgumentException(String.Format(CultureInfo.CurrentCulture, "Tabelle mit dem Namen ""{0}"" konnte nicht gefunden werden.", tableName), "tableName")

        DS.Tables(tableName).RejectChanges()

    End Sub

#End Region

#Region " SQL-Statement "

    Private Function GetSqlStatment(tableName As String, type As SqlStringTypes) As String
        Return GetSqlStatment(tableName, type, Nothing)
    End Function

    Protected Friend Overridable Function GetSqlStatment(tableName As String, type As SqlStringTypes, args As Object()) As String

        Dim res As String = ""

        ' Customized statements are not read here; they go through the overload with a custom
        ' suffix.
        If type = SqlStringTypes.Customized Then Return ""

        ' The key is table name, underscore, type name, for example "Orders_Fill"; a missing key
        ' yields Nothing.
        res = RMSqlStrings.GetString(tableName & "_" & type.ToString)

        ' A missing GetMaxId statement is returned unchanged so callers can detect its absence.
        If type = SqlStringTypes.GetMaxId AndAlso String.IsNullOrWhiteSpace(res) Then
            Return res
        End If

        Select Case type
            ' Only Fill, Delete and GetMaxId texts are formatted, so braces in Store statements
            ' are left as they are; "SELECT * FROM T WHERE Id = {0}" with args {42} becomes
            ' "SELECT * FROM T WHERE Id = 42".
            Case SqlStringTypes.Fill, SqlStringTypes.Delete, SqlStringTypes.GetMaxId
                If args IsNot Nothing AndAlso args.Length > 0 Then
                    res = String.Format(res, PrepareArgs(args))
                End If
        End Select

        Return res

    End Function

    ''' <summary>
    ''' Liefert das auszuführende SQL-Statment, eventuelle Filter und Argumente werden dabei berücksichtigt.
    ''' </summary>
    ''' <param name="dt">Referenz auf die DataTable, welche mit Daten gefüllt werden soll.</param>
    ''' <param name="sqlName">Name des SQL-Statments, zusammen mit dem TableName, ergibt dies den Schlüssel, um das richtige SQL-Statment zu laden.</param>
    ''' <param name="type">Gibt den Typ des SQL-Statements an.</param>
    ''' <param name="args">Zusätzliches Argumentenarray, welches dem SQL-String beigefügt wird.</param>
    ''' <param name="filterString">Filterstring, welcher auf das WHERE des SQL-Statements angehängt wird.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetSqlStatment(dt As DataTable, tableName As String, type As SqlStringTypes, args As Object(), filterString As String) As String

        ' Only Fill statements get the filter; every other type is returned as loaded.
        If dt Is Nothing Then Throw New ArgumentNullException("dt")

        Dim sqlStr As String = GetSqlStatment(tableName, type, args)

        'Falls eine unterstützter Typ ist!
        If Not type = SqlStringTypes.Fill Then Return sqlStr

        'Falls kein Filterstring vorhanden ist, dann braucht die folgenden Schritte nicht ausgeführt zu werden!
        If String.IsNullOrWhiteSpace(filterString) Then Return sqlStr

        ' The filter string is converted against the columns of dt and then added to the WHERE
        ' part of the statement.
        Dim sqlWhere = SqlWhereAnalyzer.ConvertWhere(dt, filterString, False)

        Return SqlWhereAnalyzer.AddFilterToWhere(sqlStr, sqlWhere)

    End Function

    Protected Overridable Function GetSqlStatment(tableName As String, customSuffix As String, args As Object()) As String

        Dim res As String = ""

        ' Same key scheme with a free suffix instead of a statement type; a missing or blank
        ' statement is returned without formatting.
        res = RMSqlStrings.GetString(tableName & "_" & customSuffix)

        If String.IsNullOrWhiteSpace(res) Then Return res

        If args IsNot Nothing AndAlso args.Length > 0 Then
            res = String.Format(res, PrepareArgs(args))
        End If

        Return res

    End Function

    ''' <summary>
    ''' Turns each argument into its text for String.Format; Nothing gives Nothing and an empty
    ''' array gives an empty array.
    ''' </summary>
    Private Function PrepareArgs(args As Object()) As String()

        If args Is Nothing Then
            Return Nothing
        ElseIf args.Length = 0 Then
            Return New String() {}
        End If

        Dim tmparr As String() = New String() {}
        Dim cnt As Integer
        For Each obj In args
            ' The array grows by one slot per argument, so the result keeps the order and count of
            ' args.
            ReDim Preserve tmparr(cnt)
            If TypeOf obj Is Date Then
                tmparr(cnt) = CDate(obj).ToString("s") '2007-04-17T12:34:56 in iso 8601 = s, t würde nur die Zeit ausgeben und die Kulturabhängig T kann das Datum nicht gewünscht formatiert werden.
            Else
                tmparr(cnt) = obj.ToString
            End If
            cnt += 1
        Next

        Return tmparr

    End Function

#End Region

#Region " Db-Definition-File(DBDF) "

    ''' <summary>
    ''' Setting a different path reloads the definition file at once and raises change notifications
    ''' for the file and its version as well.
    ''' </summary>
    Public Property DbdfFilePath As String
        Get
            Return _DbdfFilePath
        End Get
        Set(value As String)
            If Not Equals(_DbdfFilePath, value) Then
                OnPropertyChanging("DbdfFilePath")
                _DbdfFilePath = value
                OnPropertyChanged("DbdfFilePath")
                LoadDbdfFile(_DbdfFilePath)
                OnPropertyChanged("DbdfFile")
                OnPropertyChanged("DbdfVersion")
            End If
        End Set
    End Property

    Friend ReadOnly Property DbdfFile As DBDefinitionFile
        Get
            Return _dbdfFile
        End Get
    End Property

    Protected Friend ReadOnly Property DbdfVersion As DBVersion
        Get

            ' Filled on first access after each load; Nothing while no definition file is loaded.
            If _dbdfVersion Is Nothing Then
                If DbdfFile Is Nothing Then Return Nothing
                _dbdfVersion = DbdfFile.LastVersionWithAllTables
            End If

            Return _dbdfVersion

        End Get
    End Property

    ''' <summary>
    ''' Das Verzeichnis, das in der Dbdf-Datei gesetzt ist, wird dabei ignoriert und mit folgenden Angaben ersetzt.
    ''' </summary>
    ''' <param name="schemaContent">der Content des Schemas aus der Dbdf-Datei.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadDbdfFromResx(schemaContent As Byte()) As Boolean
        ' Nothing or empty content returns False and leaves the currently loaded file in place;
        ' any exception while parsing also returns False.
        If schemaContent Is Nothing Then Return False
        If schemaContent.Length = 0 Then Return False
        Try
            LoadDbdfFile(schemaContent)
            Return True
        Catch ex As System.Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A blank path or a missing file sets the definition to Nothing instead of throwing.
    ''' </summary>
    Private Sub LoadDbdfFile(filePath As String)

        'Wenn kein Pfad übergeben wurde oder die Datei nicht existier, dann wird Norhting gesetzt!
        If String.IsNullOrWhiteSpace(filePath) OrElse Not IO.File.Exists(filePath) Then
            _dbdfFile = Nothing
        Else
            _dbdfFile = New DBDefinitionFile(filePath)
        End If

        ' Forces DbdfVersion to be read again from the new file.
        _dbdfVersion = Nothing

    End Sub

    Private Sub LoadDbdfFile(schemaContent As Byte())

        'Wenn kein Dbdf-File vorhanden ist!
        If schemaContent Is Nothing OrElse schemaContent.Length = 0 Then
            _dbdfFile = Nothing
        Else
            _dbdfFile = New DBDefinitionFile(schemaContent)
        End If

        ' Forces DbdfVersion to be read again from the new content.
        _dbdfVersion = Nothing

    End Sub

#End Region

#End Region

#Region " Events "

#Region " ConnectionString Change "

    Public Event ConnectionStringChanging As ConnectionStringEventHandler

    Protected Overridable Sub OnConnectionStringChanging(e As ConnectionStringEventArgs)
        ' The same args instance is passed to the handlers, so a Cancel set by a handler is seen
        ' by SetConnection.
        Ixtelix.Core.RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent ConnectionStringChanging(Me, e))
    End Sub

    Public Event ConnectionStringChanged As ConnectionStringEventHandler

    Protected Overridable Sub OnConnectionStringChanged(oldProvider As Ixtelix.Data.Core.ProviderName, oldConnectionString As String, newProvider As Ixtelix.Data.Core.ProviderName, NewConnectionString As String)
        Ixtelix.Core.RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent ConnectionStringChanged(Me, New ConnectionStringEventArgs(oldProvider, oldConnectionString, newProvider, NewConnectionString)))
    End Sub

#End Region

#Region " DS destroyed "

    Public Event DSDestroyed As EventHandler

    Protected Overridable Sub OnDSDestroyed()
        ' Raised directly, without the helper wrapper used by the other events.
        RaiseEvent DSDestroyed(Me, EventArgs.Empty)
    End Sub

#End Region

#Region " INotify-Implementation "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        Ixtelix.Core.RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName)))
    End Sub

    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

    Protected Overridable Sub OnPropertyChanging(propertyName As String)
        Ixtelix.Core.RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(propertyName)))
    End Sub

#End Region

#End Region

#Region " IDisposable Support "

    <System.Xml.Serialization.XmlIgnore(), ComponentModel.Browsable(False), ComponentModel.ReadOnly(True), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Protected ReadOnly Property IsDisposed As Boolean
        Get
            Return disposedValue
        End Get
    End Property

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    ' Dieses Codeblock wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' DestroyDS runs first; the transaction reference is dropped before CloseConnection
        ' because CloseConnection throws while a transaction is set.
        If Not disposedValue Then
            If disposing Then
                DestroyDS()
                If _transaction IsNot Nothing Then _transaction = Nothing
                If _conn IsNot Nothing Then
                    CloseConnection()
                    _conn.Dispose()
                    _conn = Nothing
                End If
                _sysDBInfo?.Dispose()
                _sysDBInfo = Nothing
            End If
        End If
        ' Set even when disposing is False, so managed cleanup does not run in a later call.
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode oben in der Sub Dispose(disposing As Boolean) ein.
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this instance, since cleanup has
        ' already happened.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
