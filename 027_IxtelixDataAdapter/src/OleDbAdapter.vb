Option Explicit On
Option Strict On

Imports System.Data
Imports System.Data.OleDb
Imports System.Runtime.CompilerServices

''' <summary>
''' Herstellung Generischer Anbindungen an verschiedene DataBases mit 
''' Ado.Net OleDb-Anbindung
''' </summary>
''' <remarks></remarks>
'''<para>
''' Datum        ; Beschreibung
''' 09.10.2014   ; Meldung entfernt
''' 09.10.2014, 02.12.2015
'''              ; CommandTimeout hinzugefügt
''' 13.03.2018   ; Rückmeldung Datenbank beim Exception-Dialog hinzugefügt
''' 20.05.2019   ; Methode "LoadSchemaFromTable" hinzugefügt
''' 				 ; Methode "CreateMapping" zu "public" geändert
'''</para>
Public NotInheritable Class OleDbAdapter
    ''' <summary>
    ''' A private constructor prevents instances. All members are Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ' Anbindung der Methoden von ADO::DATA (Connection, Command, ...) 

#Region "Implementierte Methoden"

    ''' <summary>
    ''' ExecuteNonQuery führt die in Commandstr spezifizierten SQL-Anweisungen (DELETE, INSERT, UPDATE) 
    ''' aus und gibt kein Ergebnis zurück.
    ''' </summary>
    ''' <param name="sqlStr">Der auszuführende Datenbankbefehl.</param>
    ''' <param name="conn">Die Datenbankverbindung, die verwendet werden soll, um diesen Befehl auszuführen.</param>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function ExecuteNonQuery(ByVal sqlStr As String, ByVal conn As OleDbConnection, ByVal tx As OleDbTransaction, Optional ByVal commandTimeout As Integer = 30, Optional ByVal parameters As IEnumerable(Of OleDbParameter) = Nothing) As Integer
        ' Fehlerüberprüfung (SQL-Statemant)
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        ' Fehlerüberprüfung ((Datenbank) Connection)
        If conn Is Nothing Then Throw New ArgumentNullException("conn")

        ' The state is captured before opening. The Finally block closes the connection only
        ' if it was not open on entry, so a connection the caller opened stays open.
        Dim vRet As Integer = 0 , vStatus As ConnectionState = conn.State

        ' Öffnung der Verbindung
        Try
            ' Open is tested as a flag, so a connection that is open and also executing or
            ' fetching counts as open and is neither reopened nor closed here.
            If Not vStatus.HasFlag(ConnectionState.Open) Then conn.Open()
        Catch ex As Exception
            Throw
        End Try

        ' Without tx the method runs in its own transaction and commits or rolls back itself.
        ' With tx it only uses the transaction and never ends it.
        Dim transaction As OleDbTransaction = tx

        ' kein Sendestempel angegeben. Also Transaktion erstellen
        If transaction Is Nothing Then transaction = conn.BeginTransaction()

        Try
            ' Insert-Sendung
            Using cmd As OleDbCommand = CreateCommand(sqlStr, conn, transaction, commandTimeout, parameters)
                vRet = cmd.ExecuteNonQuery()
            End Using

            ' Insert-Transaktion bestätigen, wenn kein Sendestempel angegeben wurde
            If tx Is Nothing Then transaction.Commit()

        Catch ex As Exception
            ' Fehleraktion -> Rollback
            If tx Is Nothing Then transaction.Rollback()

            ' Server-Exception weiterleiten
            Throw
        Finally
            ' Connection schliessen
            If Not vStatus.HasFlag(ConnectionState.Open) Then conn.Close()
        End Try

        ' Number of rows the statement affected, as reported by the provider.
        Return vRet
    End Function

    ''' <summary>
    ''' Die Execute-Methode des bereitgestellten OleDbCommands wird ausgefürt 
    ''' und das erste Element das OleDbDataReader wird als Skalar Wert ausgegeben.
    ''' </summary>
    ''' <param name="sqlStr">Der auszuführende Datenbankbefehl.</param>
    ''' <param name="conn">Die Datenbankverbindung, die verwendet werden soll, um diesen Befehl auszuführen.</param>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function ExecuteScalar(ByVal sqlStr As String, ByVal conn As OleDbConnection, ByVal tx As OleDbTransaction, Optional ByVal commandTimeout As Integer = 30, Optional ByVal parameters As IEnumerable(Of OleDbParameter) = Nothing) As Object
        ' Fehlerüberprüfung (SQL-Statemant)
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        ' Fehlerüberprüfung ((Datenbank) Connection)
        If conn Is Nothing Then Throw New ArgumentNullException("conn")

        ' The same opening and closing rule as in ExecuteNonQuery applies: close only what was
        ' opened here.
        Dim vStatus As ConnectionState = conn.State

        ' Öffnung der Verbindung
        Try
            If Not vStatus.HasFlag(ConnectionState.Open) Then conn.Open()
        Catch ex As Exception
            Throw
        End Try

        Dim transaction As OleDbTransaction = tx

        ' kein Sendestempel angegeben. Also Transaktion erstellen
        If transaction Is Nothing Then transaction = conn.BeginTransaction()

        ' The value of the first column of the first row is returned. It is Nothing when there
        ' is no row.
        Try
            ' Insert-Sendung
            Using cmd As OleDbCommand = CreateCommand(sqlStr, conn, transaction, commandTimeout, parameters)
                ExecuteScalar = cmd.ExecuteScalar
            End Using

            ' Insert-Transaktion bestätigen, wenn kein Sendestempel angegeben wurde
            If tx Is Nothing Then transaction.Commit()

        Catch ex As Exception
            ' Fehleraktion -> Rollback
            If tx Is Nothing Then transaction.Rollback()

            ' Server-Exception weiterleiten
            Throw
        Finally
            ' Connection schliessen
            If Not vStatus.HasFlag(ConnectionState.Open) Then conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Die Execute-Methode des bereitgestellten OleDbCommands wird ausgefürt und ein 
    ''' OleDbDataReader wird zurückgegeben.
    ''' </summary>
    ''' <param name="sqlStr">Der auszuführende Datenbankbefehl.</param>
    ''' <param name="conn">Die Datenbankverbindung, die verwendet werden soll, um diesen Befehl auszuführen.</param>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function ExecuteReader(ByVal sqlStr As String, ByVal conn As OleDbConnection, ByVal tx As OleDbTransaction, Optional ByVal commandTimeout As Integer = 30, Optional ByVal parameters As IEnumerable(Of OleDbParameter) = Nothing) As OleDbDataReader
        ' Fehlerüberprüfung (SQL-Statemant)
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        ' Fehlerüberprüfung ((Datenbank) Connection)
        If conn Is Nothing Then Throw New ArgumentNullException("conn")

        Dim vStatus As ConnectionState = conn.State

        ' Öffnung der Verbindung
        Try
            If Not vStatus.HasFlag(ConnectionState.Open) Then conn.Open()
        Catch ex As Exception
            Throw
        End Try

        Try
            ' No transaction is created here. If conn has a pending local transaction, tx must
            ' be that transaction or OLE DB refuses to run the command. The connection stays
            ' open because the returned reader still reads from it, so closing it is up to the
            ' caller.
            Return CreateCommand(sqlStr, conn, tx, commandTimeout, parameters).ExecuteReader()
        Catch ex As Exception
            If Not vStatus.HasFlag(ConnectionState.Open) Then conn.Close()
            Throw
        End Try
    End Function

#End Region

    ' Vorbereitende Methoden

#Region "Private Methoden"

    ''' <summary>
    ''' Die Methode gibt ein OleDbCommand des angegebenen OleDbConnection zurück
    ''' </summary>
    ''' <param name="sqlStr">Der auszuführende Datenbankbefehl.</param>
    ''' <param name="conn">Die Datenbankverbindung, die verwendet werden soll, um diesen Befehl auszuführen.</param>
    Private Shared Function CreateCommand(ByVal sqlStr As String, ByVal conn As OleDbConnection, ByVal transaction As OleDbTransaction, Optional ByVal commandTimeout As Integer = 30, Optional ByVal parameters As IEnumerable(Of OleDbParameter) = Nothing) As OleDbCommand
        ' Fehlerüberprüfung (SQL-Statemant)
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        ' Fehlerüberprüfung ((Datenbank) Connection)
        If conn Is Nothing Then Throw New ArgumentNullException("conn")

        ' Befehl initialisieren -> Connection und Sql-Statemants zuweisen
        Dim vCommand As New OleDbCommand(sqlStr, conn, transaction)

        ' Übertragungsparameter hinzufügen
        If parameters IsNot Nothing Then
            For Each vParam As OleDbParameter In parameters
                ' OLE DB parameters are positional, so the enumeration order must match the
                ' order of the ? placeholders. A parameter already held by another command's
                ' collection cannot be added again and raises an exception.
                vCommand.Parameters.Add(vParam)
            Next
        End If

        ' Kommando-Timeout
        vCommand.CommandTimeout = commandTimeout

        ' The command is not disposed here. It belongs to the caller.
        Return vCommand
    End Function

#End Region

    ' Implementierung der Microsoft .NET Befehle

#Region "ADO.NET Methoden"

    ''' <summary>
    ''' Lädt Daten aus der Datenbank (SQL-Statement) in ein DataTable und gibt den kompletten Client von DataTable zurück
    ''' </summary>
    ''' <param name="sql">Eine Zeichenfolge (String) SQL-Anweisung, Name der gespeicherten Prozedur, Tabellname</param>
    ''' <returns>Objekt vom Typ DataTable</returns>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal dt As DataTable, ByVal sql As String, ByVal conn As Object, ByVal tx As Object, ByVal missingSchemaAction As MissingSchemaAction, ByVal acceptChanges As Boolean) As DataTable
        ' The casts throw InvalidCastException when conn or tx is not an OleDb object. A
        ' Nothing tx stays Nothing and leads to a new transaction.
        Return LoadFromTable(dt, sql, CType(conn, OleDbConnection), CType(tx, OleDbTransaction), missingSchemaAction, acceptChanges)
    End Function

    ''' <summary>
    ''' Lädt Daten aus der Datenbank (SQL-Statement) in ein DataTable und gibt den kompletten Client von DataTable zurück
    ''' </summary>
    ''' <param name="sql">Eine Zeichenfolge (String) SQL-Anweisung, Name der gespeicherten Prozedur, Tabellname</param>
    ''' <returns>Objekt vom Typ DataTable</returns>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal dt As DataTable, ByVal sql As String, ByVal conn As OleDbConnection, ByVal tx As OleDbTransaction, ByVal missingSchemaAction As MissingSchemaAction, ByVal acceptChanges As Boolean) As DataTable
        ' Fehlerabfrage (SQL-Statemant)
        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sql")
        ' Fehlerüberprüfung ((Datenbank) Connection)
        If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", "conn")

        Dim vCurStatus As ConnectionState = conn.State

        ' Verbindungsstatus überprüfen
        Try
            If Not vCurStatus.HasFlag(ConnectionState.Open) Then conn.Open()
        Catch ex As Exception
            Throw
        End Try

        ' Transaktionsobjekt erstellen
        Dim transaction As OleDbTransaction = tx

        ' Even a plain read runs inside a transaction. When tx is Nothing, it is committed
        ' right after Fill.
        If transaction Is Nothing Then transaction = conn.BeginTransaction()

        ' Load-Aktion

        Try
            ' Wenn kein Objekt übergeben wurde, dann neue Instanz
            If dt Is Nothing Then
                dt = New DataTable()
                ' The invariant culture applies only to a newly created table. A table passed
                ' in keeps its own Locale, which affects sorting and filter comparisons.
                dt.Locale = System.Globalization.CultureInfo.InvariantCulture
            End If

            '	Adapterobjekt erstellen

            Using adapter As New OleDbDataAdapter(sql, conn)
                ' missing schema
                adapter.MissingSchemaAction = missingSchemaAction
                ' Wenn FALSE -> AcceptChanges wird während und nach dem Füllen des DataTable nicht aufgerufen 
                ' und ReadOnly Status wird nicht gesetzt
                adapter.AcceptChangesDuringFill = acceptChanges
                ' The select command must carry the connection's pending transaction,
                ' otherwise OLE DB refuses to execute it.
                adapter.SelectCommand.Transaction = transaction
                ' This overload always uses a 120 second timeout. It does not take a timeout
                ' argument.
                adapter.SelectCommand.CommandTimeout = 120
                ' Tabelle laden
                adapter.Fill(dt)
            End Using

            ' Transaktion wurde nicht übergeben, also bestätigen
            If tx Is Nothing Then transaction.Commit()

        Catch ex As Exception
            ' Transaktion wurde nicht übergeben, also Rollback
            If tx Is Nothing Then transaction.Rollback()
            ' wenn OleDbDataAdapter.Fill() fehlschlägt, wird eine Exception ausgelöst
            Throw New InvalidOperationException("LoadFromTable - Fehler beim laden der Daten aus der Datenbank:" & vbNewLine & ex.Message, ex)
        Finally
            ' Runs after the commit or rollback, so the transaction is finished before the
            ' connection is closed.
            If Not vCurStatus.HasFlag(ConnectionState.Open) Then conn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Methode lädt Daten von einer Datenbank in ein DataSet
    ''' </summary>
    ''' <param name="ds">DataSet, für die Erstellung eines neuen Objektes übergeben Sie Nothing</param>
    ''' <param name="sql">Selektionsstatement(SQL/Stored Procedure/Function)</param>
    ''' <param name="tableName">Tabellenname, auf den in der DB zugegriffen wird.</param>
    ''' <param name="conn">Verbindungsobjekt</param>
    ''' <param name="tx">Transaktionsobject</param>
    ''' <returns>gefülltes Objekt vom Typ DataSet</returns>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal ds As DataSet, ByVal tableName As String, ByVal sql As String, ByVal conn As OleDbConnection, ByVal tx As OleDbTransaction, ByVal acceptChanges As Boolean) As DataSet
        ' This overload always uses AddWithKey, so primary key and column constraints come
        ' from the database.
        Return LoadFromTable(ds, tableName, sql, conn, tx, MissingSchemaAction.AddWithKey, acceptChanges)
    End Function

    ''' <summary>
    ''' Methode lädt Daten von einer Datenbank in ein DataSet
    ''' </summary>
    ''' <param name="ds">DataSet, für die Erstellung eines neuen Objektes übergeben Sie Nothing</param>
    ''' <param name="sql">Selektionsstatement(SQL/Stored Procedure/Function)</param>
    ''' <param name="tableName">Tabellenname, auf den in der DB zugegriffen wird.</param>
    ''' <param name="conn">Verbindungsobjekt</param>
    ''' <param name="tx">Transaktionsobject</param>
    ''' <returns>gefülltes Objekt vom Typ DataSet</returns>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal ds As DataSet, ByVal tableName As String, ByVal sql As String, ByVal conn As Object, ByVal tx As Object, ByVal missingSchemaAction As MissingSchemaAction, ByVal acceptChanges As Boolean) As DataSet
        ' The same casts apply as in the DataTable overload.
        Return LoadFromTable(ds, tableName, sql, CType(conn, OleDbConnection), CType(tx, OleDbTransaction), missingSchemaAction, acceptChanges)
    End Function

    ''' <summary>
    ''' Methode lädt Daten von einer Datenbank in ein DataSet
    ''' </summary>
    ''' <param name="ds">DataSet, für die Erstellung eines neuen Objektes übergeben Sie Nothing</param>
    ''' <param name="sql">Selektionsstatement(SQL/Stored Procedure/Function)</param>
    ''' <param name="tableName">Tabellenname, auf den in der DB zugegriffen wird.</param>
    ''' <param name="conn">Verbindungsobjekt</param>
    ''' <param name="tx">Transaktionsobject</param>
    ''' <returns>gefülltes Objekt vom Typ DataSet</returns>
    ''' <history>
    ''' 	02.01.2019	Created
    ''' </history>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal ds As DataSet, ByVal tableName As String, ByVal sql As String, ByVal conn As OleDbConnection, ByVal tx As OleDbTransaction, ByVal missingSchemaAction As MissingSchemaAction, ByVal acceptChanges As Boolean) As DataSet
        ' Fehlerabfrage (Tabellen-Name)
        If tableName Is Nothing OrElse String.IsNullOrEmpty(tableName) Then Throw New ArgumentException("Es wurde keinen Tabellen-Namen angegeben!", "tableName")
        ' Fehlerabfrage (SQL-Statemant)
        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sql")
        ' Fehlerüberprüfung ((Datenbank) Connection)
        If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", "conn")

        ' Verbindungsstatus überprüfen
        Dim vCurStatus As ConnectionState = conn.State

        ' Verbindungsstatus überprüfen
        Try
            If Not vCurStatus.HasFlag(ConnectionState.Open) Then conn.Open()
        Catch ex As Exception
            Throw
        End Try

        ' Transaktionsobjekt erstellen
        Dim transaction As OleDbTransaction = tx

        ' As in the DataTable overload, a transaction of its own is created only when tx is
        ' Nothing.
        If transaction Is Nothing Then transaction = conn.BeginTransaction()

        ' Load-Aktion

        Try
            ' Wenn kein Objekt übergeben wurde, dann neue Instanz
            If ds Is Nothing Then
                ds = New DataSet()
                ds.Locale = System.Globalization.CultureInfo.InvariantCulture
            End If
            '	Adapterobjekt erstellen
            Using adapter As New OleDbDataAdapter(sql, conn)
                ' missing schema
                adapter.MissingSchemaAction = missingSchemaAction
                ' Wenn FALSE -> AcceptChanges wird während und nach dem Füllen des DataTable nicht aufgerufen 
                ' und ReadOnly Status wird nicht gesetzt
                adapter.AcceptChangesDuringFill = acceptChanges
                ' The SelectCommand gets the transaction and keeps the default command
                ' timeout.
                adapter.SelectCommand.Transaction = transaction
                ' Tabelle laden
                adapter.Fill(ds, tableName)
            End Using

            ' Transaktion erstellt, also bestätigen
            If tx Is Nothing Then transaction.Commit()

        Catch ex As Exception
            ' Transaktion erstellt, also Rollback
            If tx Is Nothing Then transaction.Rollback()
            ' Unlike the DataTable overload, the exception is rethrown unchanged and is not
            ' wrapped.
            Throw
        Finally
            If Not vCurStatus.HasFlag(ConnectionState.Open) Then conn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lädt das Schema eines Tables aus einer Datenbank
    ''' </summary>
    ''' <param name="tableName">Name des Tables</param>
    ''' <param name="sql">Select - Statement</param>
    ''' <param name="conn">Verbindung zur Datenbank</param>
    ''' <returns>Schema des Datentable</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	19.05.2019	Created
    ''' </history>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadSchemaFromTable(ByVal tablename As String, ByVal sql As String, ByVal conn As OleDbConnection) As DataTable
        ' Fehlerabfrage (Tabellen-Name)
        If tablename Is Nothing OrElse String.IsNullOrEmpty(tablename) Then Throw New ArgumentException("Es wurde keinen Tabellen-Namen angegeben!", "tableName")
        ' Fehlerabfrage (SQL-Statemant)
        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sql")
        ' Fehlerüberprüfung ((Datenbank) Connection)
        If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", "conn")

        ' Verbindungsstatus überprüfen
        Dim vCurStatus As ConnectionState = conn.State

        ' Verbindungsstatus überprüfen
        Try
            ' This method uses no transaction. The opening and closing rule is the same as
            ' elsewhere.
            If Not vCurStatus.HasFlag(ConnectionState.Open) Then conn.Open()
        Catch ex As Exception
            Throw
        End Try

        ' temporäre Tabelle anlegen
        Dim tb = New DataTable(tablename)

        Try
            '	Adapterobjekt erstellen
            Using adapter As New OleDbDataAdapter(sql, conn)
                ' missing schema
                adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                ' Wenn FALSE -> AcceptChanges wird während und nach dem Füllen des DataTable nicht aufgerufen 
                ' und ReadOnly Status wird nicht gesetzt
                adapter.AcceptChangesDuringFill = True
                ' SchemaType.Source uses the column names as they are in the database and
                ' ignores table mappings. Together with AddWithKey it also sets the primary
                ' key. No rows are loaded.
                adapter.FillSchema(tb, SchemaType.Source)
            End Using

            ' weiterleiten der Exception
        Catch ex As Exception
            Throw
        Finally
            If Not vCurStatus.HasFlag(ConnectionState.Open) Then conn.Close()
        End Try

        ' The returned table is named tablename and holds only columns and keys.
        Return tb
    End Function

    ''' <summary>
    ''' Füllt die angegebenen Tabellen in der angegebenen Datenbank
    ''' </summary>
    ''' <param name="ds">Dataset mit den Tabellen, welche gespeichert werden sollen.</param>
    ''' <param name="tableNames">Namen der zu speichernden Tabellen.</param>
    ''' <param name="sqls">SQL-Statemants, die in Verbindung mit den angegebenen Tabellen (Tab 0 -> sqlStr 0) verwendet werden um die Datensätze zu füllen</param>
    ''' <param name="conn">Verbindung zur Datenbank</param>
    ''' <history>
    ''' 	09.10.2014  Zusätzliche Aufruf-Argumente
    ''' 	12.05.2015	Updateing Überprüfung der angegebenen Tabellenanzahl hinzugefügt
    ''' 	27.04.2007	Created
    ''' </history>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTables(ByVal ds As DataSet, ByVal tableNames As String(), ByVal sqls As String(), ByVal conflictOption As ConflictOption, ByVal conn As OleDbConnection, ByVal tx As OleDbTransaction) As Boolean
        ' Starts as False. It is set to True only after all tables are stored and, when tx is
        ' Nothing, committed.
        Dim vRet As Boolean = False
        ' Fehlerüberprüfung (DataSet)
        If ds Is Nothing Then Return True
        ' Fehlerabfrage (Tabellen) 
        If tableNames Is Nothing OrElse tableNames.Length <= 0 Then Throw New ArgumentException("Es wurden keine Tabellen-Namen angegeben!", "tableNames")
        ' Fehlerabfrage (SQL-Statemant)
        If sqls Is Nothing OrElse sqls.Length <= 0 Then Throw New ArgumentException("Es wurden keine SQL-Statemants angegeben!", "sqls")
        ' Fehlerüberprüfung ((Datenbank) Connection)
        If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", "conn")

        ' Only this top-level call opens and closes the connection. StoreTable then finds it
        ' open and leaves it open.
        Dim vCurStatus As ConnectionState = conn.State

        ' Verbindungsstatus überprüfen
        Try
            If Not vCurStatus.HasFlag(ConnectionState.Open) Then conn.Open()
        Catch ex As Exception
            Throw
        End Try

        ' Transaktionsobjekt erstellen
        Dim transaction As OleDbTransaction = tx

        ' One transaction spans all tables. StoreTable receives it and therefore never commits
        ' on its own.
        If transaction Is Nothing Then transaction = conn.BeginTransaction()

        ' Store-Aktion
        Try
            ' DataTable aktualisieren
            For i = 0 To tableNames.Length - 1
                ' tableNames(i) is paired with sqls(i). sqls needs at least as many entries as
                ' tableNames, and extra entries are ignored. A name that is not in ds gives
                ' Nothing, and StoreTable rejects that with an ArgumentException.
                vRet = StoreTable(ds.Tables(tableNames(i)), sqls(i), conflictOption, conn, transaction, 0)
                ' 09.02.2009
                ' wenn "vRet" = FALSE -> es ist kein Fehler aufgestzreten, sondern es ist keine Synchronisation mehr notwendig
                If Not vRet Then
                    If tx Is Nothing Then transaction.Rollback()
                    Return False
                End If
            Next
            ' Transaktion wurde nicht übergeben, also bestätigen
            If tx Is Nothing Then transaction.Commit()

            ' Reached only when every table was stored. An early Return False skips the
            ' remaining tables and this commit.
            vRet = True
            ' 09.02.2009
            ' Anzeige des DBConcurrencyException Formular zum Überprüfen 
            ' und aktualisieren der Datensätze, welche in der Datenank verändert wurden.
        Catch ex As DBConcurrencyException
            ' Dialog anzeigen
            ShowDBConcurrencyException(ex)
        Catch ex As Exception
            ' Transaktion wurde nicht übergeben, also Rollback
            If tx Is Nothing Then transaction.Rollback()
            Throw
        Finally
            If Not vCurStatus.HasFlag(ConnectionState.Open) Then conn.Close()
        End Try

        ' True also when ds is Nothing, since there is nothing to store.
        Return vRet
    End Function

    ''' <summary>
    ''' Füllt die angegebene Tabelle in der angegebenen Datenbank
    ''' </summary>
    ''' <param name="dataTable">Tabelle, welche gespeichert werden soll.</param>
    ''' <param name="sql">SQL-Statemant, der in Verbindung mit der angegebenen Tabelle verwendet wird um die Datensätze zu füllen</param>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTable(ByVal dataTable As DataTable, ByVal sql As String, ByVal conflictOption As ConflictOption, ByVal conn As Object, ByVal tx As Object, Optional ByVal sourceIdx As Integer = 0) As Boolean
        ' The casts throw when the objects are not OleDb types.
        Return StoreTable(dataTable, sql, conflictOption, CType(conn, OleDbConnection), CType(tx, OleDbTransaction), sourceIdx)
    End Function

    ''' <summary>
    ''' Füllt die angegebene Tabelle in der angegebenen Datenbank
    ''' </summary>
    ''' <param name="dataTable">Tabelle, welche gespeichert werden soll.</param>
    ''' <param name="sql">SQL-Statemant, der in Verbindung mit der angegebenen Tabelle verwendet wird um die Datensätze zu füllen</param>
    ''' <param name="conn">Verbindung zur Datenbank</param>
    ''' <history>
    ''' 	26.09.2011  Neue Mapping-Variante
    ''' 	09.10.2014  Zusätzliche Aufruf-Argumente
    ''' 	19.06.2015  Zusätzliches Argumetn (tx) in StoreTable abgeändert
    ''' 		(nun wird entweder eine bestehende Transaktion verwendet, oder es wird eine neue erstellt)
    ''' </history>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTable(
            ByVal dataTable As DataTable,
            ByVal sql As String,
            ByVal conflictOption As ConflictOption,
            ByVal conn As OleDbConnection,
            ByVal tx As OleDbTransaction,
            ByVal sourceIdx As Integer) As Boolean

        ' Stays False when a DBConcurrencyException is caught and shown. Other exceptions are
        ' rethrown.
        dim vRet As Boolean = False

        ' Fehlerüberprüfung (Sendungstabelle)
        If dataTable Is Nothing Then Throw New ArgumentException("Es wurden keine Tabelle angegeben!", "dataTable")
        ' Fehlerabfrage (SQL-Statemant)
        If sql Is Nothing OrElse sql.Length <= 0 Then Throw New ArgumentException("Es wurde kein SQL-Statemant angegeben!", "sql")
        ' Fehlerüberprüfung ((Datenbank) Connection)
        If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", "conn")

        ' The Finally block inside the Using closes the connection only if it was closed on
        ' entry.
        Dim vCurStatus As ConnectionState = conn.State

        ' Verbindungsstatus überprüfen
        Try
            If Not vCurStatus.HasFlag(ConnectionState.Open) Then conn.Open()
        Catch ex As Exception
            Throw
        End Try

        ' Transaktionsobjekt erstellen
        Dim transaction As OleDbTransaction = tx

        ' Without tx this method owns the transaction, so all three passes over deleted, added
        ' and modified rows are committed together or rolled back together.
        If transaction Is Nothing Then transaction = conn.BeginTransaction()

        ' anonyme Methodeneigenschaft (wird für automatische Erzeugung von AutoID-Werten benötigt)
        Dim vEvent As OleDbRowUpdatedEventHandler = Nothing

        ' Store-Aktion
        Using adapter As New OleDbDataAdapter(sql, conn)
            ' The adapter, the command builder and the generated commands all share this
            ' transaction. When tx is Nothing, this method commits or rolls back. Otherwise
            ' that is left to the caller.
            Try
                ' Wenn in der Tabelle ein Feld mit Eigenschaft autoincrement
                If HasAutoId(dataTable) Then
                    ' Event dem Adapter hinzufügen - Eigenschaftzuweisung
                    vEvent = AddressOf OnCustRowUpdated
                    ' Datenadapter - Ereignishandler
                    ' nachfolgende ROWS updated
                    AddHandler adapter.RowUpdated, vEvent
                End If

                ' Mapping der Tabellen-Felder zu Datenbank-Felder erstellen
                CreateMapping(adapter, dataTable, False, sourceIdx)

                ' Transaktionsobjekt erstellen
                adapter.SelectCommand.Transaction = transaction

                ' Standard Fehlerabfrage für notwendige Tabellen-Felder (dataTable) (leicht verfügbar) aktivieren
                adapter.MissingSchemaAction = MissingSchemaAction.Error

                ' standard Tabellen-Felder Namen verwenden
                ' ['Error' when unknown Tabellen-Feldname, 'Ignore' unknown Feldnamen]
                adapter.MissingMappingAction = MissingMappingAction.Ignore

                ' nach der Aktualisierung von DataSet-Methode des DataAdapters aufrufen.
                ' AcceptChanges ist bereits zuvor nicht aufgerufen 
                adapter.AcceptChangesDuringUpdate = False

                ' Für die Carrier-Tabelle, erstellen wir ein CommandBuilder-Objekt, um die anderen DML-Anweisungen zu generieren.
                Dim cmdBuilder As New OleDbCommandBuilder(adapter)
                ' für standard-mäßige Überprüfung nach AutoID Werten
                ' Abfangen DBConcurrencyException
                ' 09.02.2009
                ' Formular zum Überprüfen der Datensätze in "ShowDBConcurrencyException" eingebaut
                cmdBuilder.ConflictOption = conflictOption
                ' Generated INSERT, UPDATE and DELETE statements quote table and column names
                ' in square brackets, so names containing spaces or reserved words still work.
                cmdBuilder.QuotePrefix = "["
                cmdBuilder.QuoteSuffix = "]"

                ' Daten-Absenden

                Dim vEntry() As DataRow
                '	alle löschen	-	DataRowState als Parameter
                vEntry = dataTable.Select(Nothing, Nothing, DataViewRowState.Deleted)
                ' Deleted rows are sent first, then added, then modified ones. Removing rows
                ' first frees their key values, so an added row that reuses the key of a
                ' deleted row does not collide with a unique constraint in the database.
                adapter.Update(vEntry)

                '	alle neuen  -	DataRowState als Parameter
                vEntry = dataTable.Select(Nothing, Nothing, DataViewRowState.Added)
                adapter.Update(vEntry)

                '	alle bearbeiteten -	DataRowState als Parameter
                vEntry = dataTable.Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent)
                ' Inserted rows are not sent a second time here. Because
                ' AcceptChangesDuringUpdate is False, they keep the Added state even after the
                ' identity handler has written their new key.
                adapter.Update(vEntry)

                ' wurde keine Transaktion angegeben, Bestätigen 
                If tx Is Nothing Then transaction.Commit()

                ' After success every row still carries its Added, Modified or Deleted state.
                ' The caller has to call AcceptChanges itself, otherwise the same changes are
                ' sent again on the next call.
                vRet = true

                ' 09.02.2009
                ' Anzeige des DBConcurrencyException Formular zum Überprüfen 
                ' und aktualisieren der Datensätze, welche in der Datenank verändert wurden.
            Catch ex As DBConcurrencyException
                ' wurde keine Transaktion angegeben, Rollback
                If tx Is Nothing Then transaction.Rollback()
                ' Dialog anzeigen
                ShowDBConcurrencyException(ex)
            Catch ex As Exception
                ' wurde keine Transaktion angegeben, Rollback 
                If tx Is Nothing Then transaction.Rollback()

                ' Server-Exception weiterleiten
                Throw
            Finally
                ' nur schliessen,wenn diese Methode die Verbindung geöffnet hat
                If Not vCurStatus.HasFlag(ConnectionState.Open) Then conn.Close()

                ' Ereignishandler, wenn zugewiesen
                If vEvent IsNot Nothing Then RemoveHandler adapter.RowUpdated, vEvent
            End Try
        End Using

        ' True only when all three passes ran without an exception. False means a concurrency
        ' conflict happened and its dialog has already been shown to the user.
        Return vRet ' True
    End Function

    ''' <summary>
    ''' Füllt die angegebene Tabelle in der angegebenen Datenbank
    ''' </summary>
    ''' <param name="ds">Dataset mit den Tabellen, welche gespeichert werden sollen.</param>
    ''' <param name="tableName">Namen der zu speichernden Tabelle.</param>
    ''' <param name="sql">SQL-Statemant, der in Verbindung mit der angegebenen Tabelle verwendet wird um die Datensätze zu füllen</param>
    ''' <param name="conn">Verbindung zur Datenbank</param>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTable(ByVal ds As DataSet, ByVal tableName As String, ByVal sql As String, ByVal conflictOption As ConflictOption, ByVal conn As OleDbConnection, ByVal tx As OleDbTransaction, Optional ByVal sourceIdx As Integer = 0) As Boolean
        ' Fehlerüberprüfung (DataSet)
        If ds Is Nothing Then Return True
        ' Fehlerabfrage (Tabellen) 
        If tableName Is Nothing OrElse tableName.Length <= 0 Then Throw New ArgumentException("Es wurden keine Tabellen-Namen angegeben!", "tableName")
        ' Fehlerabfrage (SQL-Statemant)
        If sql Is Nothing OrElse sql.Length <= 0 Then Throw New ArgumentException("Es wurden keine SQL-Statemants angegeben!", "sql")
        ' Fehlerüberprüfung ((Datenbank) Connection)
        If conn Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein.", "conn")

        ' The checks above run before the lookup. A tableName missing from ds still reaches
        ' StoreTable as Nothing and fails there.
        Return StoreTable(ds.Tables(tableName), sql, conflictOption, conn, tx, sourceIdx)
    End Function

    ''' <summary>
    ''' Füllt die angegebene Tabelle in der angegebenen Datenbank
    ''' </summary>
    ''' <param name="adapter">OleDbDataAdapter - Wenn noch nicht gefüllt, sollte er <b>nothing</b> sein und wird hier generiert</param>
    ''' <param name="table">Datentable, welches gerade abgehandelt und verarbeitet wird.</param>
    ''' <param name="forFill">TRUE -> verwendet man diese Methode zum Auslesen der Daten aus der Datenbank, FALSE -> zum Überschreiben.</param>
    ''' <param name="sourceIdx">Index in der Eigenschaften-Liste (Extended Properties)</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	26.09.2011  Neue Mapping-Variante
    ''' 	19.05.2019	Erstellung der Map-Methode im Adapter als public (Quellcodesauslesung von aussen ermöglichen)
    ''' </history>
    Public Shared Sub CreateMapping(ByRef adapter As OleDbDataAdapter, ByVal table As DataTable, ByVal forFill As Boolean, ByVal sourceIdx As Integer)
        ' Fehlerüberprüfung
        If adapter Is Nothing Then Throw New ArgumentNullException("adapter")
        ' adapter is taken ByRef, but it is never reassigned here. The caller's reference
        ' stays the same.
        If table Is Nothing Then Throw New ArgumentNullException("table")

        ' Exceptions pass through unchanged. The catch only rethrows.
        Try
            Dim vTableMapping As System.Data.Common.DataTableMapping
            Dim vSource As String
            If table.ExtendedProperties.Contains("Source") Then
                ' Existing table mappings are removed before any check on the source value.
                ' With a blank table source the adapter is left with no mapping at all.
                adapter.TableMappings.Clear()

                ' sourceIdx picks which of the "Source" entries applies. The same index is
                ' used for the table and for every column.
                vSource = table.ExtendedProperties.GetSource(sourceIdx)
                If Not String.IsNullOrWhiteSpace(vSource) Then
                    ' For filling, the table name maps to itself. For writing, the database
                    ' source name maps to the DataTable name.
                    If forFill Then
                        ' Mapping der Tabellen-Namen erstellen
                        vTableMapping = adapter.TableMappings.Add(table.TableName, table.TableName)
                    Else
                        ' Mapping der Tabellen-Namen erstellen
                        vTableMapping = adapter.TableMappings.Add(vSource, table.TableName)
                    End If

                    For Each vColumn As DataColumn In table.Columns
                        ' Die DataTable-Felder auf die entsprechenden Datenbank-Felder ordnen
                        If vColumn.ExtendedProperties.Contains("Source") Then
                            vSource = vColumn.ExtendedProperties.GetSource(sourceIdx)
                            ' A column whose source is blank gets no mapping. With
                            ' MissingMappingAction.Ignore in StoreTable, that column is left
                            ' out of the generated commands.
                            If Not String.IsNullOrWhiteSpace(vSource) Then vTableMapping.ColumnMappings.Add(vSource, vColumn.ColumnName)
                        Else
                            ' Every column of a table that has a "Source" entry must have its
                            ' own "Source" entry, even when its value is blank.
                            Throw New InvalidOperationException("Es wurde keine ""Source"" für die Spalte """ & vColumn.ColumnName & """ im Schema angegeben!")
                        End If
                    Next
                End If
            Else
                ' A table without a "Source" entry is rejected before the adapter is used.
                ' This check comes after the mapping list has been cleared.
                Throw New InvalidOperationException("Es wurde keine ""Source"" für die Tabelle """ & table.TableName & """ im Schema angegeben!")
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Überprüfung, ob eine DataTable eine automatisch erstellte ID hat
    ''' </summary>
    ''' <param name="table">DataTable - Tabelle mit Schema</param>
    ''' <returns><b>True</b> - vorhanden</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	26.09.2011  Neue Mapping-Variante
    ''' </history>
    Private Shared Function HasAutoId(ByVal table As DataTable) As Boolean
        ' A Nothing table counts as having no auto ID, so StoreTable registers no RowUpdated
        ' handler for it.
        If table Is Nothing Then Return False
        For Each col As DataColumn In table.Columns
            If col.AutoIncrement Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Ermittelt die Spalte einer DataTable mit automatisch erstellter ID
    ''' </summary>
    ''' <param name="table">DataTable - Tabelle mit Schema</param>
    ''' <returns>erste Spalte mit AutoID, sonst Nothing</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	26.09.2011  Neue Mapping-Variante
    ''' </history>
    Private Shared Function GetAutoIncrementColumn(ByVal table As DataTable) As DataColumn
        If table Is Nothing Then Return Nothing
        For Each col As DataColumn In table.Columns
            ' The first AutoIncrement column found wins. OnCustRowUpdated relies on this when
            ' it writes the new identity value.
            If col.AutoIncrement Then Return col
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' wird für die Ereignishandlerfunktion für den DataAdapter verwendet
    ''' -> hinzufügen der Automatisch-Erzeugten ID's
    ''' </summary>
    ''' <param name="sender">OleDbDataAdapter - Absender</param>
    ''' <param name="args">Argumente</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	26.09.2011  Neue Mapping-Variante
    ''' </history>
    Private Shared Sub OnCustRowUpdated(ByVal sender As Object, ByVal args As OleDbRowUpdatedEventArgs)
        ' Die ADO.NET-Architektur startet vor dem Hinzufügen neuer Daten die Bearbeitung 
        ' des EntschlüsselungsID-Wertes. Das bedeutet, dass es keinen garantierten Wert für diese Eigenschaft gibt. 
        ' In Datentypen mit umfassender verteilter Anbindung wie z.B. ADO.NET wird daher empfohlen, 
        ' bei der Programmierung keine Abhängigkeiten zwischen eindeutigen, fortlaufenden Schlüsseln zu gestalten. 
        ' Da häufig eine Verbindung zwischen zwei oder mehr Relationskomponenten benötigt wird, 
        ' sind alternative Möglichkeiten, wie unten beschrieben, verwendbar.

        '[Use the @@IDENTITY Function] 
        '[Query or update relatied data in a separate operation] 
        '[Use IDENTITY_SCOPE or SCOPE_IDENTITY() Functions]

        If args.Status = 0 AndAlso (args.StatementType = StatementType.Insert) Then

            ' @@IDENTITY is queried on the same connection and in the same transaction as the
            ' INSERT. It yields the last identity value generated on that connection.
            Const GET_IDENTITY_KEY As String = "SELECT @@IDENTITY"

            ' args.Status = 0 is UpdateStatus.Continue, so only rows whose INSERT succeeded
            ' reach this point. CInt rounds non-integer numeric values half to even, e.g. 2.5
            ' becomes 2.
            Dim key As Integer = CInt(New OleDbCommand(GET_IDENTITY_KEY, args.Command.Connection, args.Command.Transaction).ExecuteScalar())
            ' The key is written into the first AutoIncrement column only. A second
            ' AutoIncrement column in the same table is never filled from the database.
            args.Row(GetAutoIncrementColumn(args.Row.Table)) = key
        End If
    End Sub

    ''' <summary>
    ''' Zeigt die Eigenschaften der DBConcurrency-Exception an.
    ''' </summary>
    ''' <param name="ex">DBConcurrency-Exception</param>
    '''<history>13.03.2018 ; Rückmeldung Datenbank beim Exception-Dialog hinzugefügt</history>
    Private Shared Sub ShowDBConcurrencyException(ByVal ex As DBConcurrencyException)
        ' Anzeige des DBConcurrencyException Dialogs
        Using frm As New DBConcurrencyExceptionDialog()
            ' Alle Fehler-Rows in einem Array kopieren
            Dim vRows(ex.RowCount - 1) As DataRow
            ' DBConcurrencyException.RowCount gives the size of the array. CopyToRows fills it
            ' with the rows whose update or delete touched no database row.
            ex.CopyToRows(vRows)

            ' header erstellen (alle spalten des Tabellen- Schemas bis auf die ersten 3)
            For i = 3 To vRows(0).Table.Columns.Count - 1
                ' The first three columns of the table are skipped, both in the header and in
                ' the cells further down, so both loops start at 3 and must stay in step.
                frm.dgvErrorRows.Columns.Add(vRows(0).Table.Columns(i).ColumnName, vRows(0).Table.Columns(i).Caption)
            Next

            ' Zeilen aufreihen
            For vRowIdx = 0 To ex.RowCount - 1
                ' The header is built from the first failing row's table. All copied rows are
                ' expected to share that schema.
                Using vNewRow As New DataGridViewRow
                    ' Zellen in der Zeile aufreihen
                    For vCellCnt = 3 To vRows(0).Table.Columns.Count - 1
                        ' Felder anzeigen OHNE ID
                        Using vNewCell As New DataGridViewTextBoxCell
                            ' Zell-Text
                            Dim vVersion As DataRowVersion = If(vRows(vRowIdx).RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                            vNewCell.Value = vRows(vRowIdx).Item(vCellCnt, vVersion)
                            ' Überprüfung von Original zu Aktuell
                            If vRows(vRowIdx).Item(vCellCnt, DataRowVersion.Original).ToString <> vRows(vRowIdx).Item(vCellCnt, vVersion).ToString Then
                                ' Hintergrundfarbe ändern
                                vNewCell.Style.BackColor = Color.Red
                            End If
                            ' Zeile erweitern
                            vNewRow.Cells.Add(vNewCell)
                        End Using
                    Next

                    ' Zeile anfüge
                    frm.dgvErrorRows.Rows.Add(vNewRow)
                End Using
            Next

            ' Dialog anzeigen
            frm.ShowDialog()
        End Using
    End Sub

#Region "ADO.NET Methoden"

    '''<history>
    '''Datum 		; Beschreibung
    '''
    '''	13.03.2018	; Integer Wert, welcher von der Datenbank zurückgegeben wird anpassen
    '''</history>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function GetTableId(sql As String, conn As OleDbConnection) As Integer
        ' The connection must already be open. This method neither opens nor closes it and
        ' uses no transaction.
        Using command As New OleDbCommand(sql, conn)
            Dim id As Object = command.ExecuteScalar()
            ' A DBNull result gives 0.
            If IsDBNull(id) Then
                Return 0
            Else
                ' When the query returns no row, ExecuteScalar gives Nothing and CInt(Nothing)
                ' is 0. Non-integer numbers are rounded half to even.
                Return CInt(id)
            End If
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Synchronized on a Shared method locks on the type, so all synchronized calls of this
    ''' class run one after another across threads, including long fills and updates.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function TestSQLStatement(sql As String, conn As OleDbConnection) As Boolean
        ' Fehlerabfrage (SQL-Statemant)
        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then Throw New ArgumentException("Es wurde kein SQL-Statement angegeben!", "sql")
        ' Fehlerüberprüfung ((Datenbank) Connection)
        If conn Is Nothing Then Throw New ArgumentException("Es wurde keine Verbindung zur Datenbank angegeben!", "conn")

        ' 1 - Verbindung öffnen
        ' Verbindungsstatus überprüfen
        Dim vStatus As ConnectionState = conn.State
        If Not vStatus.HasFlag(ConnectionState.Open) Then conn.Open()

        ' SQL-Statement vorbereiten
        Using command As New OleDbCommand(sql, conn)
            Try
                ' The statement is really executed, not only checked, so changes made by DML
                ' statements stay in the database.
                command.ExecuteScalar()
            Catch ex As Exception
                Throw
            Finally
                ' The connection is closed afterwards only if this method opened it.
                If Not vStatus.HasFlag(ConnectionState.Open) Then conn.Close()
            End Try
        End Using
        ' The method returns True or throws. It never returns False.
        Return True
    End Function

End Class
