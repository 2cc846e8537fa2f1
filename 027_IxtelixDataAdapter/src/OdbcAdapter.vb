Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Holds only shared members. Each Synchronized shared method locks on the type, so all calls
''' through this class run one at a time, across threads as well.
''' </summary>
Public NotInheritable Class OdbcAdapter
    Private Sub New()
    End Sub

#Region "ExecuteNonQuery"

    ''' <summary>
    ''' Das SQL-Konstrukt wird als QueryNegative an die angegebene Datenbankverbindung weitergegeben.
    ''' </summary>
    ''' <param name="sqlStr">Das Konstrukt als QueryNegative Statement/param>
    ''' <param name="conn">Die Datenbankverbindung</param>
    ''' <param name="tx">Eine eventuell genutzte Transaktion</param>
    ''' <returns>Die Anzahl der vom Statement betroffenen Zeilen</returns>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn der parameter sqlStr nicht angegeben wurde.</exception>
    ''' <exception cref="ArgumentNullException">Wird ausgelöst, wenn der Parameter conn nicht angegeben wurde.</exception>
    ''' <exception cref="ExecuteOdbcException">Wird ausgelöst, sobalt die interne Ausführung des Kommandos fehlschaffen sollte.</exception>        
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function ExecuteNonQuery(
            ByVal sqlStr As String,
            ByVal conn As OdbcConnection, ByVal tx As OdbcTransaction,
            Optional ByVal commandTimeout As Integer = 30,
            Optional ByVal parameters As IEnumerable(Of OdbcParameter) = Nothing
        ) As Integer
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", NameOf(sqlStr))
        If conn Is Nothing Then Throw New ArgumentNullException(NameOf(conn))

        Dim localTransaction As OdbcTransaction
        Dim connState As ConnectionState
        Dim rslt As Integer
        Dim ex As Exception

        ' The state is taken before opening, so the Finally block closes only a connection this
        ' method opened. A connection the caller passed in open stays open.
        connState = conn.State '--> ConnectionState merken

        Try
            ' ConnectionState is a flag enum and Closed is zero, so the Open flag is tested rather
            ' than compared for equality.
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Open() '--> Verbindung öffnen, wenn notwendig
        Catch ex
            'throw...
            Throw
        End Try

        '--> Transaktion verwenden, oder neu erstellen
        localTransaction = tx
        ' Without a caller transaction a local one is started here and also committed or rolled
        ' back here. A transaction passed in is left for the caller to end.
        If localTransaction Is Nothing Then
            localTransaction = conn.BeginTransaction()
        End If

        Try
            ' The command must carry the transaction, because ODBC commands on a connection with a
            ' pending local transaction fail without it. The result is the driver's row count, and
            ' -1 for statements other than insert, update and delete.
            Using cmd As OdbcCommand = CreateCommand(sqlStr, conn, localTransaction, commandTimeout, parameters)
                rslt = cmd.ExecuteNonQuery()
            End Using

            ' The test is on tx, not localTransaction, so only a transaction started in this
            ' method is committed.
            If tx Is Nothing Then
                '--> Transaktion verwendenen: Commit ausführen
                localTransaction.Commit()
            End If
        Catch ex
            ' Rollback happens only for the local transaction. Throw then rethrows the original
            ' exception with its stack trace.
            If tx Is Nothing Then
                '--> Transaktion verwenden: Nur Daten nach 'SavePoint' verwerfen
                localTransaction.Rollback()
            End If
            'throw ...
            Throw
        Finally
            ' This runs after commit or rollback, so the connection is never closed while a local
            ' transaction is still open.
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Close() '--> ConnectionState wieder herstellen
        End Try
        Return rslt
    End Function

#End Region

#Region "ExecuteScalar"

    ''' <summary>
    ''' Das SQL-Konstrukt wird als Scalar an die angegebene Datenbankverbindung weitergegeben.
    ''' </summary>
    ''' <param name="sqlStr">Das Konstrukt als Scalar Statement/param>
    ''' <param name="conn">Die Datenbankverbindung</param>
    ''' <param name="tx">Eine eventuell genutzte Transaktion</param>
    ''' <returns>Der Zielwert des Datensatzes</returns>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn der parameter sqlStr nicht angegeben wurde.</exception>
    ''' <exception cref="ArgumentNullException">Wird ausgelöst, wenn der Parameter conn nicht angegeben wurde.</exception>
    ''' <exception cref="ExecuteOdbcException"></exception>        
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function ExecuteScalar(
            ByVal sqlStr As String,
            ByVal conn As OdbcConnection, ByVal tx As OdbcTransaction,
            Optional ByVal commandTimeout As Integer = 30,
            Optional ByVal parameters As IEnumerable(Of OdbcParameter) = Nothing
        ) As Object
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", NameOf(sqlStr))
        If conn Is Nothing Then Throw New ArgumentNullException(NameOf(conn))

        Dim localTransaction As OdbcTransaction
        Dim connState As ConnectionState
        Dim rslt As Object
        Dim ex As Exception

        connState = conn.State  '--> ConnectionState merken

        Try
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Open() '--> Verbindung öffnen, wenn notwendig
        Catch ex
            'throw...
            Throw
        End Try

        '--> Transaktion verwenden, oder neu erstellen
        localTransaction = tx
        If localTransaction Is Nothing Then
            localTransaction = conn.BeginTransaction()
        End If

        Try
            ' Returns the first column of the first row. The result is Nothing for an empty result
            ' set and DBNull for a null value.
            Using cmd As OdbcCommand = CreateCommand(sqlStr, conn, localTransaction, commandTimeout, parameters)
                rslt = cmd.ExecuteScalar()
            End Using
            If tx Is Nothing Then
                '--> Transaktion verwenden: Commit ausführen
                localTransaction.Commit()
            End If
        Catch ex
            If tx Is Nothing Then
                '--> Transaktion verwenden: Nur Daten nach 'SavePoint' verwerfen
                localTransaction.Rollback()
            End If
            'throw...
            Throw
        Finally
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Close() '--> ConnectionState wieder herstellen
        End Try
        Return rslt
    End Function

#End Region

#Region "ExecuteReader"

    ''' <summary>
    ''' Das SQL-Konstrukt wird als Reader an die angegebene Datenbankverbindung weitergegeben.
    ''' </summary>
    ''' <param name="sqlStr">Das Konstrukt als Reader Statement/param>
    ''' <param name="conn">Die Datenbankverbindung</param>
    ''' <param name="tx">Eine eventuell genutzte Transaktion</param>
    ''' <returns>Der Zielwert des Datensatzes</returns>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn der parameter sqlStr nicht angegeben wurde.</exception>
    ''' <exception cref="ArgumentNullException">Wird ausgelöst, wenn der Parameter conn nicht angegeben wurde.</exception>
    ''' <exception cref="ExecuteOdbcException"></exception>        
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function ExecuteReader(
            ByVal sqlStr As String,
            ByVal conn As OdbcConnection, ByVal tx As OdbcTransaction,
            Optional ByVal commandTimeout As Integer = 30,
            Optional ByVal parameters As IEnumerable(Of OdbcParameter) = Nothing
        ) As OdbcDataReader
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", NameOf(sqlStr))
        If conn Is Nothing Then Throw New ArgumentNullException(NameOf(conn))

        Dim connState As ConnectionState
        Dim rslt As OdbcDataReader
        Dim ex As Exception

        connState = conn.State  '--> ConnectionState merken

        Try
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Open() '--> Verbindung öffnen, wenn notwendig
        Catch ex
            'throw...
            Throw
        End Try

        Try
            ' No transaction is started here and tx is used as given. If this method opened the
            ' connection, it stays open after return so the reader can be read. Closing the reader
            ' and the connection is up to the caller.
            rslt = CreateCommand(sqlStr, conn, tx, commandTimeout, parameters).ExecuteReader()
        Catch ex
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Close()
            'throw...
            Throw
        End Try

        Return rslt
    End Function

#End Region

#Region "CreateCommand"

    Private Shared Function CreateCommand(
            ByVal sqlStr As String,
            ByVal conn As OdbcConnection, ByVal transaction As OdbcTransaction,
            Optional ByVal commandTimeout As Integer = 30,
            Optional ByVal parameters As IEnumerable(Of OdbcParameter) = Nothing
        ) As OdbcCommand
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", NameOf(sqlStr))
        If conn Is Nothing Then Throw New ArgumentNullException(NameOf(conn))

        Dim cmd As OdbcCommand

        cmd = New OdbcCommand(sqlStr, conn, transaction)

        '--> Parameters hinzufügen
        If parameters IsNot Nothing Then
            ' ODBC binds parameters by position, so their order must match the order of the '?'
            ' placeholders in sqlStr.
            For Each param As OdbcParameter In parameters
                ' An OdbcParameter can belong to only one parameter collection at a time, so each
                ' call needs parameter objects that are not held by another command.
                cmd.Parameters.Add(param)
            Next
        End If

        ' Timeout is given in seconds, and 0 means no limit.
        cmd.CommandTimeout = commandTimeout

        Return cmd
    End Function


#End Region

#Region "LoadFromTable"

    ''' <summary>
    ''' Lädt eine Datenbanktabelle und füllt damit eine DataTable.
    ''' Falls eine DataTable als Parameter angegeben wurde, wird diese vorher geleert und dann befüllt..
    ''' </summary>
    ''' <param name="dt">Die zu befüllende Datatable.</param>
    ''' <param name="sql">Das Statement mit dem die Daten geladen werden sollen.</param>
    ''' <param name="conn">Die Verbindung zur Datenbank.</param>
    ''' <param name="tx">Eine eventuell vorhandene Transaktion.</param>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn das Parameter 'dt', 'sql', 'conn' nicht übergeben wurde.</exception>
    ''' <exception cref="InvalidOperationException">Wird ausgelöst, sobald ein Fehler beim Laden der Daten aus der Datenbank auftreten sollte.</exception>
    ''' <returns>Gibt die gefüllte Datatable zurück.</returns>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal dt As DataTable, ByVal sql As String, ByVal conn As Object, ByVal tx As Object, ByVal missingSchemaAction As MissingSchemaAction, ByVal acceptChanges As Boolean) As DataTable
        ' CType throws InvalidCastException for objects that are not ODBC types. Nothing passes
        ' through as Nothing.
        Return LoadFromTable(dt, sql, CType(conn, OdbcConnection), CType(tx, OdbcTransaction), missingSchemaAction, acceptChanges)
    End Function

    ''' <summary>
    ''' Lädt eine Datenbanktabelle und füllt damit eine DataTable.
    ''' Falls eine DataTable als Parameter angegeben wurde, wird diese vorher geleert und dann befüllt..
    ''' </summary>
    ''' <param name="dt">Die zu befüllende Datatable.</param>
    ''' <param name="sql">Das Statement mit dem die Daten geladen werden sollen.</param>
    ''' <param name="conn">Die Verbindung zur Datenbank.</param>
    ''' <param name="tx">Eine eventuell vorhandene Transaktion.</param>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn das Parameter 'dt', 'sql', 'conn' nicht übergeben wurde.</exception>
    ''' <exception cref="InvalidOperationException">Wird ausgelöst, sobald ein Fehler beim Laden der Daten aus der Datenbank auftreten sollte.</exception>
    ''' <returns>Gibt die gefüllte Datatable zurück.</returns>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal dt As DataTable, ByVal sql As String, ByVal conn As OdbcConnection, ByVal tx As OdbcTransaction, ByVal missingSchemaAction As MissingSchemaAction, ByVal acceptChanges As Boolean) As DataTable
        ' Only Nothing and empty strings are rejected here; a whitespace-only statement reaches
        ' the driver.
        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", NameOf(sql))
        If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", NameOf(conn))

        Dim connState As ConnectionState '--> Zum initialisieren der Verbindung
        Dim localTransaction As OdbcTransaction
        Dim ex As Exception

        connState = conn.State

        Try
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Open()
        Catch ex
            'throw...
            Throw
        End Try

        localTransaction = tx
        If localTransaction Is Nothing Then
            localTransaction = conn.BeginTransaction()
        End If

        Try
            ' Without a table from the caller, a new table with invariant culture is created, so
            ' sorting and comparison do not depend on the user's culture.
            If dt Is Nothing Then
                dt = New DataTable()
                dt.Locale = CultureInfo.InvariantCulture
            End If

            Using oda As OdbcDataAdapter = New OdbcDataAdapter(sql, conn)
                oda.MissingSchemaAction = missingSchemaAction
                ' With False, filled rows stay Added and a later Update would insert them again.
                oda.AcceptChangesDuringFill = acceptChanges
                oda.SelectCommand.Transaction = localTransaction
                ' Fixed 120-second timeout, unlike the 30-second default of the Execute methods.
                oda.SelectCommand.CommandTimeout = 120
                ' Fill adds to the rows already in dt. With a primary key, rows with a matching
                ' key are refreshed instead of appended.
                oda.Fill(dt)
            End Using

            If tx Is Nothing Then
                '--> Transaktion verwendenen: Commit ausführen
                localTransaction.Commit()
            End If
        Catch ex
            If tx Is Nothing Then
                '--> Transaktion verwenden: Nur Daten nach 'SavePoint' verwerfen
                localTransaction.Rollback()
            End If
            ' Every failure, a failed commit included, arrives as InvalidOperationException with
            ' the original exception as InnerException.
            Throw New InvalidOperationException("LoadFromTable - Fehler beim laden der Daten aus der Datenbank:" & Environment.NewLine & ex.Message, ex)
        Finally
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Läd die angegebene Datenbanktabelle aus der Datenbank in die angegebene Tabellenstruktur.
    ''' </summary>
    ''' <param name="ds">Eine DataSet welche als Zielobjekt genutzt wird.</param>
    ''' <param name="tableName">Der Name der Datenbankstabelle.</param>
    ''' <param name="sql">Das Statement für die gewünschte Tabelle.</param>
    ''' <param name="conn">Die Datenbankverbinung.</param>
    ''' <param name="tx">Eine eventuell eingesetzte Transaction.</param>
    ''' <param name="acceptChanges">Der Status des DataSet Objekts drauf.</param>
    ''' <returns>Gibt die gefüllte Datatable zurück.</returns>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn der Tablename, das sql-Statement oder die Datenbankverbindung nicht angegeben wurden.</exception>
    ''' <exception cref="ArgumentNullException">Wird ausgelöst, wenn das DataSet Objekt nicht angegeben wurde.</exception>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ds As DataSet, tableName As String, sql As String, conn As OdbcConnection, tx As OdbcTransaction, acceptChanges As Boolean) As DataSet
        ' AddWithKey brings the primary key along, so a repeated fill refreshes rows by key
        ' instead of duplicating them.
        Return LoadFromTable(ds, tableName, sql, conn, tx, MissingSchemaAction.AddWithKey, acceptChanges)
    End Function

    ''' <summary>
    ''' Läd die angegebene Datenbanktabelle aus der Datenbank in die angegebene Tabellenstruktur.
    ''' </summary>
    ''' <param name="ds">Eine DataSet welche als Zielobjekt genutzt wird.</param>
    ''' <param name="tableName">Der Name der Datenbankstabelle.</param>
    ''' <param name="sql">Das Statement für die gewünschte Tabelle.</param>
    ''' <param name="conn">Die Datenbankverbindung.</param>
    ''' <param name="tx">Eine eventuell eingesetzte Transaction.</param>
    ''' <param name="missingSchemaAction">Gibt an wie mit fehlenden Schema-Informationen umgegangen werden soll.</param>      
    ''' <param name="acceptChanges">Der Status des DataSet Objekts drauf.</param>
    ''' <returns>Gibt die gefüllte Datatable zurück.</returns>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn der Tablename, das sql-Statement oder die Datenbankverbindung nicht angegeben wurden.</exception>
    ''' <exception cref="ArgumentNullException">Wird ausgelöst, wenn das DataSet Objekt nicht angegeben wurde.</exception>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ds As DataSet, tableName As String, sql As String, conn As Object, tx As Object, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataSet
        Return LoadFromTable(ds, tableName, sql, CType(conn, OdbcConnection), CType(tx, OdbcTransaction), missingSchemaAction, acceptChanges)
    End Function

    ''' <summary>
    ''' Läd die angegebene Datenbanktabelle aus der Datenbank in die angegebene Tabellenstruktur.
    ''' </summary>
    ''' <param name="ds">Eine DataSet welche als Zielobjekt genutzt wird.</param>
    ''' <param name="tableName">Der Name der Datenbankstabelle.</param>
    ''' <param name="sql">Das Statement für die gewünschte Tabelle.</param>
    ''' <param name="conn">Die Datenbankverbindung.</param>
    ''' <param name="tx">Eine eventuell eingesetzte Transaction.</param>
    ''' <param name="missingSchemaAction">Gibt an wie mit fehlenden Schema-Informationen umgegangen werden soll.</param>
    ''' <param name="acceptChanges">Der Status des DataSet Objekts drauf.</param>
    ''' <returns>Gibt die gefüllte Datatable zurück.</returns>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn der Tablename, das sql-Statement oder die Datenbankverbindung nicht angegeben wurden.</exception>
    ''' <exception cref="ArgumentNullException">Wird ausgelöst, wenn das DataSet Objekt nicht angegeben wurde.</exception>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ds As DataSet, tableName As String, sql As String, conn As OdbcConnection, tx As OdbcTransaction, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataSet
        If tableName Is Nothing OrElse String.IsNullOrEmpty(tableName) Then Throw New ArgumentException("Es wurde keinen Tabellen-Namen angegeben!", NameOf(tableName))
        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", NameOf(sql))
        If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", NameOf(conn))

        Dim connState As ConnectionState '--> Zum initialisieren der Verbindung
        Dim localTransaction As OdbcTransaction
        Dim ex As Exception

        connState = conn.State

        Try
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Open()
        Catch ex
            'throw...
            Throw
        End Try

        localTransaction = tx
        If localTransaction Is Nothing Then
            localTransaction = conn.BeginTransaction()
        End If

        Try
            If ds Is Nothing Then
                ds = New DataSet()
                ds.Locale = CultureInfo.InvariantCulture
            End If

            ' No timeout is set here, so the command default of 30 seconds applies.
            Using oda = New OdbcDataAdapter(sql, conn)
                oda.MissingSchemaAction = missingSchemaAction
                oda.AcceptChangesDuringFill = acceptChanges
                oda.SelectCommand.Transaction = localTransaction
                ' Fills the table with this name in ds and creates it if it is missing.
                oda.Fill(ds, tableName)
            End Using

            If tx Is Nothing Then
                '--> Transaction verwendenen: Commit ausführen
                localTransaction.Commit()
            End If
        Catch ex
            If tx Is Nothing Then
                '--> Transaction verwenden: Nur Daten nach 'SavePoint' verwerfen
                localTransaction.Rollback()
            End If
            'throw...
            Throw
        Finally
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Close()
        End Try
        Return ds
    End Function

#End Region

#Region "LoadSchema"

    ''' <summary>
    ''' Läd das Statement und die dazugehörige Datenbanktabelle in das angegebene Schema der DataTable.
    ''' </summary>
    ''' <param name="tablename">Der Name der Datenbankstabelle.</param>
    ''' <param name="sql">Das Statement für die gewünschte Tabelle.</param>
    ''' <param name="conn">Die Datenbankverbinung.</param>        
    ''' <returns>Gibt die mit Schemainformationen gefüllte Datatable zurück.</returns>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn der Tablename, das sql-Statement oder die Datenbankverbindung nicht angegeben wurden.</exception>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadSchemaFromTable(tablename As String, sql As String, conn As OdbcConnection) As DataTable
        If tablename Is Nothing OrElse String.IsNullOrEmpty(tablename) Then Throw New ArgumentException("Es wurde keinen Tabellen-Namen angegeben!", "tableName")
        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", NameOf(sql))
        If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", NameOf(conn))

        Dim connState As ConnectionState
        Dim dt As DataTable
        Dim ex As Exception

        connState = conn.State

        Try
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Open()
        Catch ex
            'throw...
            Throw
        End Try

        ' The table takes the given name. SchemaType.Source uses the source column names and no
        ' table mappings.
        dt = New DataTable(tablename)
        Try
            Using oda As OdbcDataAdapter = New OdbcDataAdapter(sql, conn)
                oda.MissingSchemaAction = MissingSchemaAction.AddWithKey
                oda.AcceptChangesDuringFill = True
                ' Only schema information is read, no rows. No transaction is assigned, so the
                ' connection must not have a pending local transaction.
                oda.FillSchema(dt, SchemaType.Source)
            End Using
        Catch ex
            'throw...
            Throw
        Finally
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Close()
        End Try
        Return dt
    End Function

#End Region

#Region "StoreTables"

    ''' <summary>
    ''' Speichert die angewendeten Tabellen in der Datenbank
    ''' </summary>
    ''' <param name="ds">Das Datenbank-Objekt welches gespeichert werden soll.</param>
    ''' <param name="tableNames">Die Namen der Tabellen die gespeichert werden sollen.</param>
    ''' <param name="sqls">Die zu den Tabellen angewendeten SQL-Statementes.</param>    
    ''' <param name="conflictOption">Die Option welche angibt wie der Conflictcheck von statten gehen soll.</param>
    ''' <param name="conn">Die Datenbankverbindung.</param>
    ''' <param name="tx">Eine eventuell eingesetzte Transaktion.</param>
    ''' <returns>Gibt True zurück wenn die Daten gespeichert werden konnten, ansonsten False.</returns>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn eine benötigte Information nicht übergeben wurde.</exception>
    ''' <exception cref="ArgumentNullException">Wird ausgelöst, sobald das Verbindungs-Objekt nicht angegeben wurde.</exception>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTables(ds As DataSet, tableNames As String(), sqls As String(), conflictOption As ConflictOption, conn As OdbcConnection, tx As OdbcTransaction) As Boolean
        Dim rtn As Boolean
        Dim connState As ConnectionState
        Dim localTransaction As OdbcTransaction
        Dim ex As Exception

        rtn = False
        ' Nothing to save counts as success.
        If ds Is Nothing Then
            '--> Abbruch!
            Return True
        Else
            If tableNames Is Nothing OrElse tableNames.Length <= 0 Then Throw New ArgumentException("Es wurden keine Tabellen-Namen angegeben!", NameOf(tableNames))
            If sqls Is Nothing OrElse sqls.Length <= 0 Then Throw New ArgumentException("Es wurden keine SQL-Statemants angegeben!", NameOf(sqls))
            If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", NameOf(conn))

            connState = conn.State '--> ConnectionState (Ausgangssituation )merken

            Try
                If Not connState.HasFlag(ConnectionState.Open) Then conn.Open() '--> Verbindung öffnen
            Catch ex
                'throw...
                Throw
            End Try

            localTransaction = tx
            If localTransaction Is Nothing Then
                '--> Transaktion neu starten
                localTransaction = conn.BeginTransaction()
            End If

            Try
                For idx As Integer = 0 To tableNames.Length - 1
                    ' Every table gets the same transaction, so StoreTable never commits on its
                    ' own. The single commit below happens only after all tables were saved.
                    ' tableNames and sqls are paired by index, so sqls must have at least as many
                    ' entries as tableNames. An unknown table name gives Nothing here, and
                    ' StoreTable then throws ArgumentException.
                    rtn = StoreTable(ds.Tables(tableNames(idx)), sqls(idx), conflictOption, conn, localTransaction, 0)
                    ' StoreTable reports a concurrency conflict, which it has already shown, as
                    ' False. The loop stops at the first such table, and the Finally block below
                    ' still restores the connection state.
                    If Not rtn Then
                        If tx Is Nothing Then localTransaction.Rollback()
                        Return False
                    End If
                Next
                If tx Is Nothing Then
                    '--> Transaktion erfordert Commit
                    localTransaction.Commit()
                End If
                rtn = True
            Catch concEx As DBConcurrencyException
                ' The conflict is shown, and the method returns False.
                ShowDBConcurrencyException(concEx)
            Catch ex
                If tx Is Nothing Then
                    '--> Transaktion verwenden: Nur Daten nach 'SavePoint' verwerfen
                    localTransaction.Rollback()
                End If
                'throw...
                Throw
            Finally
                If Not connState.HasFlag(ConnectionState.Open) Then conn.Close() '--> Verbindung in ursprünglichen Status versetzen
            End Try

            Return rtn
        End If
    End Function

#End Region

#Region "StoreTable"

    ''' <summary>
    ''' Speichert die Daten in der Datenbank in der angegebenen Tabelle
    ''' </summary>
    ''' <param name="dataTable">Das Datenbank-Objekt welches gespeichert werden soll.</param>
    ''' <param name="sql">Das SQL-Statement mit welcher die entsprechende Tabelle angewendet wurde.</param>  
    ''' <param name="conflictOption">Die Option welche angibt wie der Conflictcheck von statten gehen soll.</param>
    ''' <param name="conn">Die Datenbankverbindung.</param>
    ''' <param name="tx">Eine eventuell eingesetzte Transaktion.</param>
    ''' <returns>Gibt True zurück wenn die Daten gespeichert werden konnten, ansonsten False.</returns>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn die Datatable, kein konkretes sql-Statement oder keine Datenbankverbindung angegeben wurde.</exception>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTable(dataTable As DataTable, sql As String, conflictOption As ConflictOption, conn As Object, tx As Object, Optional ByVal sourceIdx As Integer = 0) As Boolean
        Return StoreTable(dataTable, sql, conflictOption, CType(conn, OdbcConnection), CType(tx, OdbcTransaction), sourceIdx)
    End Function

    ''' <summary>
    ''' Speichert die Daten in der Datenbank in der angegebenen Tabelle
    ''' </summary>
    ''' <param name="dataTable">Das Datenbank-Objekt welches gespeichert werden soll.</param>
    ''' <param name="sql">Das SQL-Statement mit welcher die entsprechende Tabelle angewendet wurde.</param>  
    ''' <param name="conflictOption">Die Option welche angibt wie der Conflictcheck von statten gehen soll.</param>
    ''' <param name="conn">Die Datenbankverbindung.</param>
    ''' <param name="tx">Eine eventuell eingesetzte Transaktion.</param>
    ''' <returns>Gibt True zurück wenn die Daten gespeichert werden konnten, ansonsten False.</returns>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn die Datatable, kein konkretes sql-Statement oder keine Datenbankverbindung angegeben wurde.</exception>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTable(dataTable As DataTable, sql As String, conflictOption As ConflictOption, conn As OdbcConnection, tx As OdbcTransaction, ByVal sourceIdx As Integer) As Boolean
        Dim rtn As Boolean
        Dim connState As ConnectionState
        Dim localTransaction As OdbcTransaction
        Dim ex As Exception
        Dim custRowUpdatedEvent As OdbcRowUpdatedEventHandler

        rtn = False
        ' ds.Tables returns Nothing for an unknown name, so a wrong table name from the callers
        ' ends here.
        If dataTable Is Nothing Then Throw New ArgumentException("Es wurden keine Tabelle angegeben!", NameOf(dataTable))
        If sql Is Nothing OrElse sql.Length <= 0 Then Throw New ArgumentException("Es wurde kein SQL-Statemant angegeben!", NameOf(sql))
        If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", NameOf(conn))

        connState = conn.State '--> ConnectionState (Ausgangssituation )merken

        Try
            If Not connState.HasFlag(ConnectionState.Open) Then conn.Open() '--> Verbindung öffnen
        Catch ex
            'throw...
            Throw
        End Try

        localTransaction = tx
        If localTransaction Is Nothing Then
            '--> Transaktion neu starten
            localTransaction = conn.BeginTransaction()
        End If

        custRowUpdatedEvent = Nothing
        Using oda As OdbcDataAdapter = New OdbcDataAdapter(sql, conn)
            Try
                ' The handler is attached only for tables with an auto-increment column, so that
                ' the identity created by the database is written back into each inserted row.
                If HasAutoId(dataTable) Then
                    custRowUpdatedEvent = New OdbcRowUpdatedEventHandler(AddressOf OnCustRowUpdated)
                    AddHandler oda.RowUpdated, custRowUpdatedEvent
                End If

                ' Update mapping: the source table name is mapped to the DataTable name. Missing
                ' "Source" properties throw here, before any row is written. Because this is
                ' inside the Try, a transaction started here is rolled back.
                CreateMapping(oda, dataTable, False, sourceIdx)

                '--> SelectCommand
                oda.SelectCommand.Transaction = localTransaction
                '--> DataAdapter Flags
                oda.MissingSchemaAction = MissingSchemaAction.Error
                ' A missing table or column mapping does not raise an error. Columns whose Source
                ' is blank are therefore not mapped.
                oda.MissingMappingAction = MissingMappingAction.Ignore
                ' AcceptChangesDuringUpdate is False so rows keep their Deleted, Added and
                ' Modified states after each Update call. The three Select calls below depend on
                ' this, and after a rollback the rows still show as unsaved. After a successful
                ' save the caller has to call AcceptChanges, or the next StoreTable sends the same
                ' changes again.
                oda.AcceptChangesDuringUpdate = False

                ' The command builder generates the insert, update and delete commands from the
                ' select statement. ConflictOption decides which original values go into the WHERE
                ' clause of updates and deletes. Identifiers are quoted with square brackets.
                Dim cb As OdbcCommandBuilder = New OdbcCommandBuilder(oda)
                cb.ConflictOption = conflictOption
                cb.QuotePrefix = "["
                cb.QuoteSuffix = "]"
                '--> Deleted rows auswahl
                Dim deleteRows = dataTable.Select(Nothing, Nothing, DataViewRowState.Deleted)
                ' Updates run in a fixed order: deletes first, then inserts, then modifications. A
                ' deleted row's key is freed before a new row with the same key is inserted.
                ' Update with an empty array sends nothing.
                oda.Update(deleteRows)

                '--> New rows auswahl
                Dim newRows = dataTable.Select(Nothing, Nothing, DataViewRowState.Added)
                oda.Update(newRows)

                '--> Modified rows auswahl
                Dim modiRows = dataTable.Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent)
                oda.Update(modiRows)

                If tx Is Nothing Then
                    '--> Transaktion verwendenen: Commit ausführen
                    localTransaction.Commit()
                End If
                ' A DBConcurrencyException means an update or delete touched zero rows under the
                ' chosen ConflictOption. It is shown in a dialog rather than rethrown, so the
                ' method returns False. Rows sent before the conflicting row were already written
                ' inside the transaction.
                rtn = True
            Catch concEx As DBConcurrencyException
                If tx Is Nothing Then
                    '--> Transaktion verwenden: Nur Daten nach 'SavePoint' verwerfen
                    localTransaction.Rollback()
                End If
                ShowDBConcurrencyException(concEx)
            Catch ex
                If tx Is Nothing Then
                    '--> Transaktion verwenden: Nur Daten nach 'SavePoint' verwerfen
                    localTransaction.Rollback()
                End If
                'throw...
                Throw
            Finally
                ' The connection is closed only if this method opened it. The handler is removed
                ' before the adapter is disposed.
                If Not connState.HasFlag(ConnectionState.Open) Then conn.Close() '--> Verbindung in ursprünglichen Status versetzen
                If custRowUpdatedEvent IsNot Nothing Then RemoveHandler oda.RowUpdated, custRowUpdatedEvent
            End Try
        End Using

        Return rtn
    End Function

    ''' <summary>
    ''' Speichert die Daten in der Datenbank in der angegebenen Tabelle
    ''' </summary>
    ''' <param name="ds">Das Datenbank-Objekt welches gespeichert werden soll.</param>
    ''' <param name="tableName">Der Name der Tabelle die gespeichert werden soll.</param>
    ''' <param name="sql">Für die Tabelle angewendete SQL-Statement.</param>    
    ''' <param name="conflictOption">Die Option welche angibt wie der Conflictcheck von statten gehen soll.</param>
    ''' <param name="conn">Die Datenbankverbindung.</param>
    ''' <param name="tx">Eine eventuell eingesetzte Transaktion.</param>      
    ''' <returns>Gibt True zurück wenn die Daten gespeichert werden konnten, ansonsten False.</returns>
    ''' <exception cref="ArgumentException">Wird ausgelöst, wenn eine benötigte Information nicht übergeben wurde.</exception>
    ''' <exception cref="ArgumentNullException">Wird ausgelöst, sobald das Verbindungs-Objekt nicht angegeben wurde.</exception>
    ''' <remarks></remarks>        
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTable(ds As DataSet, tableName As String, sql As String, conflictOption As ConflictOption, conn As OdbcConnection, tx As OdbcTransaction, Optional ByVal sourceIdx As Integer = 0) As Boolean
        Dim rtn As Boolean

        rtn = False
        ' Nothing to save counts as success.
        If ds Is Nothing Then
            '--> Abbruch!
            Return True
        Else
            If tableName Is Nothing OrElse tableName.Length <= 0 Then Throw New ArgumentException("Es wurden keine Tabellen-Namen angegeben!", NameOf(tableName))
            If sql Is Nothing OrElse sql.Length <= 0 Then Throw New ArgumentException("Es wurden keine SQL-Statemants angegeben!", NameOf(sql))
            If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", NameOf(conn))

            rtn = StoreTable(ds.Tables(tableName), sql, conflictOption, conn, tx, sourceIdx)
        End If
        Return rtn
    End Function

#End Region

#Region "CreateMapping"

    ''' <summary>
    ''' Legt das Tabellen und Spaltenmapping entweder für Fill oder Update für die entsprechende Tabelle fest
    ''' </summary>
    ''' <param name="adapter">Der zu nutzende DataAdapter</param>
    ''' <param name="table">Die zu nutzende Tabelle</param>
    ''' <param name="forFill">True für das Fill-Mapping (Source -> Target), False für Update-Mapping(Target -> Source)</param>
    ''' <exception cref="ArgumentNullException">Falls adapter = Nothing oder table = Nothing</exception>
    ''' <exception cref="InvalidOperationException">Falls Tabelle keine "Source"-Property hat oder Spalte keine "Source"-Property hat</exception>
    Public Shared Sub CreateMapping(ByRef adapter As OdbcDataAdapter, table As DataTable, forFill As Boolean, sourceIdx As Integer)
        If adapter Is Nothing Then Throw New ArgumentNullException(NameOf(adapter))
        If table Is Nothing Then Throw New ArgumentNullException(NameOf(table))

        '--> Mapping erstellen
        Try
            ' The table and every column need a "Source" extended property, otherwise
            ' InvalidOperationException is thrown.
            If table.ExtendedProperties.Contains("Source") Then
                '--> Tabelle enthält eine "Source" = Name des Access-Tabelle bzw. der View
                Dim dtm As DataTableMapping
                Dim tblSource As String

                ' Earlier mappings are removed, so the adapter maps only this table.
                adapter.TableMappings.Clear()

                tblSource = table.ExtendedProperties.GetSource(sourceIdx)
                ' A blank source value adds no mapping and raises no error. The adapter then works
                ' with its default mappings.
                If Not String.IsNullOrWhiteSpace(tblSource) Then
                    If forFill Then
                        '--> Tabelle enthält eine "Source" = Name des Access-Tabelle bzw. der View
                        dtm = adapter.TableMappings.Add(table.TableName, table.TableName)
                    Else
                        '--> Tabelle enthält eine "Source" = Name des Access-Tabelle bzw. der View
                        dtm = adapter.TableMappings.Add(tblSource, table.TableName)
                    End If
                    '--> Spalten mappen
                    For Each col As DataColumn In table.Columns
                        ' The property must exist even when its value is blank. A blank value
                        ' leaves the column unmapped.
                        If col.ExtendedProperties.Contains("Source") Then
                            '--> Spalte enthält eine "Source" = Name der entsprechenden Spalte in der Access-Tabelle bzw. der View
                            Dim srcCol As String
                            srcCol = col.ExtendedProperties.GetSource(sourceIdx)
                            If Not String.IsNullOrWhiteSpace(srcCol) Then
                                dtm.ColumnMappings.Add(srcCol, col.ColumnName)
                            End If
                        Else
                            '--> Spalte enthält keine Source! Dies muss vermieden werden!
                            Throw New InvalidOperationException("Es wurde keine ""Source"" für die Spalte """ & col.ColumnName & """ im Schema angegeben!")
                        End If
                    Next
                End If
            Else
                '--> Tabelle enthält keine "Source"! Dies muss vermieden werden!
                Throw New InvalidOperationException("Es wurde keine ""Source"" für die Tabelle """ & table.TableName & """ im Schema angegeben!")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Prüft ob die Tabelle eine AutoInkrementSpalte hat
    ''' </summary>
    ''' <param name="table">Zu prüfende Tabelle</param>
    ''' <returns>True für Tabelle mit AutoInkrement-Spalte</returns>
    Private Shared Function HasAutoId(table As DataTable) As Boolean
        ' Nothing counts as a table without an auto-increment column.
        If table Is Nothing Then Return False
        For Each col As DataColumn In table.Columns
            If col.AutoIncrement Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Ermittelt die AutoInkrement-Spalte einer Tabelle
    ''' </summary>
    ''' <param name="table">Die zu prüfende Tabelle</param>
    ''' <returns>AutoInkrement-Spalte oder Nothing</returns>
    Private Shared Function GetAutoIncrementColumn(table As DataTable) As DataColumn
        If table Is Nothing Then Return Nothing
        For Each col As DataColumn In table.Columns
            If col.AutoIncrement Then Return col
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Ermittelt die Identity nach dem Schreiben in die Datenbank
    ''' </summary>
    ''' <param name="sender">OdbcDataAdapeter</param>
    ''' <param name="args">RowUpdate-Event-Args</param>
    Private Shared Sub OnCustRowUpdated(ByVal sender As Object, ByVal args As OdbcRowUpdatedEventArgs)
        ' Handles only inserts that succeeded. Rows skipped or failed by the adapter are not
        ' touched.
        If (args.Status = UpdateStatus.Continue AndAlso args.StatementType = StatementType.Insert) Then
            ' Get the Autoincrement value and store it in the
            ' autoincrement column of the just inserted row.
            Dim cmd As OdbcCommand = New OdbcCommand("SELECT @@IDENTITY", args.Command.Connection, args.Command.Transaction)
            ' CInt throws when the result is DBNull or does not fit in an Integer, so identity
            ' values must stay inside the Int32 range.
            Dim newID As Integer = CInt(cmd.ExecuteScalar())
            ' Only the first auto-increment column of the table receives the new value.
            args.Row(GetAutoIncrementColumn(args.Row.Table)) = newID
        End If
    End Sub

    Private Shared Sub ShowDBConcurrencyException(ex As DBConcurrencyException)
        Using dlgConException As DBConcurrencyExceptionDialog = New DBConcurrencyExceptionDialog()
            ' Get the rows with errors.
            Dim rowsWithErrors(ex.RowCount - 1) As DataRow
            ' ex.RowCount rows are copied, matching the size of the array.
            ex.CopyToRows(rowsWithErrors)

            ' Create columns for the DataGridView from the DataTable columns.
            For j = 3 To rowsWithErrors(0).Table.Columns.Count - 1
                dlgConException.dgvErrorRows.Columns.Add(rowsWithErrors(0).Table.Columns(j).ColumnName, rowsWithErrors(0).Table.Columns(j).Caption)
            Next

            ' Create rows in the DataGridView from the rows with errors.
            For i = 0 To ex.RowCount - 1
                Using row As DataGridViewRow = New DataGridViewRow()
                    For j = 3 To rowsWithErrors(0).Table.Columns.Count - 1
                        Using dgvc = New DataGridViewTextBoxCell()
                            If rowsWithErrors(i).RowState = DataRowState.Deleted Then
                                dgvc.Value = rowsWithErrors(i)(j, DataRowVersion.Original)
                            Else
                                dgvc.Value = rowsWithErrors(i)(j)

                                ' Set the Style.BackColor. This triggers the CellFormatting event.
                                If rowsWithErrors(i)(j, DataRowVersion.Original).ToString <> rowsWithErrors(i)(j, DataRowVersion.Current).ToString Then
                                    dgvc.Style.BackColor = Color.Red
                                End If
                            End If
                            row.Cells.Add(dgvc)
                        End Using
                    Next
                    dlgConException.dgvErrorRows.Rows.Add(row)
                End Using
            Next

            ' The dialog is modal. It is shown while the type lock of the Synchronized caller is
            ' still held, so other calls into this class wait until it is closed.
            dlgConException.ShowDialog()
        End Using
    End Sub

#End Region

#Region "TestSql-Methods"

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function GetTableId(sql As String, conn As OdbcConnection) As Integer
        ' The connection is used as given with no transaction, so it must already be open.
        Using cmd As OdbcCommand = New OdbcCommand(sql, conn)
            Dim result = cmd.ExecuteScalar()
            ' DBNull gives 0. An empty result gives Nothing, which CInt also turns into 0.
            If IsDBNull(result) Then
                Return 0
            End If
            Return CInt(result)
        End Using
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function TestSQLStatement(sql As String, conn As OdbcConnection) As Boolean
        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then Throw New ArgumentException("Es wurde kein SQL-Statement angegeben!", NameOf(sql))
        If conn Is Nothing Then Throw New ArgumentException("Es wurde keine Verbindung zur Datenbank angegeben!", NameOf(conn))

        ' The statement is actually executed without a transaction, so statements that change data
        ' take effect.
        Dim connState As ConnectionState = conn.State
        If Not connState.HasFlag(ConnectionState.Open) Then conn.Open()
        Using cmd As OdbcCommand = New OdbcCommand(sql, conn)
            Try
                Dim result = cmd.ExecuteScalar()
            Catch ex As Exception
                Throw
            Finally
                ' The connection is closed afterwards only if this method opened it.
                If Not connState.HasFlag(ConnectionState.Open) Then conn.Close()
            End Try
            ' Success returns True. A failing statement throws instead of returning False.
            Return True
        End Using
    End Function

#End Region

End Class
