Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Runtime.CompilerServices

''' <summary>
''' The class has only Shared members. MethodImplOptions.Synchronized on a Shared method locks on
''' the type, so all synchronized calls in this class run one after another across threads.
''' </summary>
Public NotInheritable Class SqlAdapter
    Private Sub New()
    End Sub

#Region "ExecuteNonQuery"
    ''' <summary>
    ''' Führt das angegebene SQL Statement aus.
    ''' </summary>
    ''' <param name="sqlStr">Das SQL-Statement.</param>
    ''' <param name="conn">Eine <see cref="SqlConnection">Datenbankverbindung</see>.</param>
    ''' <param name="tx">Ein Transaktionsobjekt.</param>
    ''' <param name="commandTimeout">Der Wert kann 0 ein, um einen baldigen Fehler abzufangen.</param>
    ''' <param name="parameters">Parameter welche zum Befehl hinzugefügt werden.</param>
    ''' <returns>Die Anzahl der betroffenen Zeilen</returns>
    ''' <exception cref="ArgumentException">Das Argument sqlStr enthält den Wert Nothing, Eine Zeichenfolge mit der Länge 0 (null) oder ein Wert, der nur aus Leerzeichen besteht.</exception>
    ''' <exception cref="ArgumentNullException">Wenn ein übergebener Parameter den Wert <c>Null</c> hat.</exception>
    ''' <remarks>
    ''' Wenn <paramref name="tx"/> nicht <c>Null</c> ist,
    ''' wird nichts unternommen. Wenn <paramref name="tx"/> bei Fehlern <c>Null</c> ist, 
    ''' wird die interne Transaktion zurückgerollt und Fehler weitergeleitet.
    ''' </remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function ExecuteNonQuery(ByVal sqlStr As String,
                                           ByVal conn As SqlConnection,
                                           ByVal tx As SqlTransaction,
                                           Optional ByVal commandTimeout As Integer = 30,
                                           Optional ByVal parameters As IEnumerable(Of SqlParameter) = Nothing) As Integer
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then
            Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        End If

        If conn Is Nothing Then
            Throw New ArgumentNullException("conn")
        End If

        ' The state is read once, before opening. The Finally block uses it to close only a
        ' connection this call opened itself, so a connection the caller already had open stays
        ' open.
        Dim connState As ConnectionState = conn.State
        Try
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Open()
            End If
        Catch ex As Exception
            Throw
        End Try

        Dim transaction As SqlTransaction = tx
        ' A transaction is started only when the caller passes none. Commit and Rollback below
        ' touch only this own transaction, so a caller's tx is never completed here. With tx =
        ' Nothing, conn must not hold a pending transaction, because SqlConnection allows only one
        ' at a time.
        If transaction Is Nothing Then
            transaction = conn.BeginTransaction()
        End If

        Try
            Dim cmd As SqlCommand = CreateCommand(sqlStr, conn, transaction, commandTimeout, parameters)
            ' Assigning to the function name sets the return value. Commit still runs after it.
            ' SqlCommand.ExecuteNonQuery returns -1 for statements other than INSERT, UPDATE and
            ' DELETE.
            ExecuteNonQuery = cmd.ExecuteNonQuery()

            If tx Is Nothing Then
                transaction.Commit()
            End If
        Catch ex As Exception
            If tx Is Nothing Then
                transaction.Rollback()
            End If

            Throw
        Finally
            ' This runs after Commit or Rollback, so the own transaction is complete before the
            ' connection closes.
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Close()
            End If
        End Try
    End Function
#End Region

#Region "ExecuteScalar"
    ''' <summary>
    ''' Führt das Statement aus und liefert den Wert der ersten Zelle der 
    ''' ersten Zeile des Ergebnisses. Zusätzliche Spalten oder Zeilen werden ignoriert.
    ''' </summary>
    ''' <param name="sqlStr">Das SQL-Statement.</param>
    ''' <param name="conn">Eine <see cref="SqlConnection">Datenbankverbindung</see>.</param>
    ''' <param name="tx">Ein Transaktionsobjekt.</param>
    ''' <param name="commandTimeout">Der Wert kann 0 ein, um einen baldigen Fehler abzufangen.</param>
    ''' <param name="parameters">Parameter welche zum Befehl hinzugefügt werden.</param>
    ''' <returns>Die erste Zelle der ersten Zeile als <c>Object</c></returns>
    ''' <exception cref="ArgumentException">Das Argument sqlStr enthält den Wert Nothing, Eine Zeichenfolge mit der Länge 0 (null) oder ein Wert, der nur aus Leerzeichen besteht.</exception>
    ''' <exception cref="ArgumentNullException">Wenn ein übergebener Parameter den Wert <c>Null</c> hat.</exception>
    ''' <remarks>
    ''' Wenn <paramref name="conn"/> geschlossen ist, so wird die Verbindung 
    ''' temporär geöffnet und später wieder geschlossen.
    ''' Wenn <paramref name="tx"/> nicht <c>Null</c> ist,
    ''' wird nichts unternommen. Wenn <paramref name="tx"/> bei Fehlern <c>Null</c> ist, 
    ''' wird die interne Transaktion zurückgerollt und Fehler weitergeleitet.
    ''' </remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function ExecuteScalar(ByVal sqlStr As String,
                                         ByVal conn As SqlConnection,
                                         ByVal tx As SqlTransaction,
                                         Optional ByVal commandTimeout As Integer = 30,
                                         Optional ByVal parameters As IEnumerable(Of SqlParameter) = Nothing) As Object
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then
            Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        End If

        If conn Is Nothing Then
            Throw New ArgumentNullException("conn")
        End If

        ' Verbindungszustand ermitteln
        Dim connState As ConnectionState = conn.State

        Try
            ' Datenbank von SQL öffnen
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Open()
            End If
        Catch ex As Exception
            Throw
        End Try

        Dim transaction As SqlTransaction = tx
        If transaction Is Nothing Then
            transaction = conn.BeginTransaction()
        End If

        Try
            Dim cmd As SqlCommand = CreateCommand(sqlStr, conn, transaction, commandTimeout, parameters)
            ' The result is Nothing when the statement returns no rows, and DBNull.Value when the
            ' first cell is NULL.
            ExecuteScalar = cmd.ExecuteScalar()

            If tx Is Nothing Then
                transaction.Commit()
            End If
        Catch ex As Exception
            If tx Is Nothing Then
                transaction.Rollback()
            End If

            Throw
        Finally
            ' Konnte Datenbank verbunden werden,
            ' so Datenbank wieder abtrennen 
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Close()
            End If
        End Try
    End Function
#End Region

#Region "ExecuteReader"
    ''' <summary>
    ''' Führt das SQL Statement aus.
    ''' </summary>
    ''' <param name="sqlStr">Das SQL-Statement.</param>
    ''' <param name="conn">Eine <see cref="SqlConnection">Datenbankverbindung</see>.</param>
    ''' <param name="tx">Ein Transaktionsobjekt.</param>
    ''' <param name="commandTimeout">Der Wert kann 0 sein, um einen baldigen Fehler abzufangen.</param>
    ''' <param name="parameters">Parameter welche zum Befehl hinzugefügt werden.</param>
    ''' <returns>Ein <c>SqlDataReader</c>-Objekt</returns>
    ''' <exception cref="ArgumentException">Das Argument sqlStr enthält den Wert <c>Nothing</c>, Eine Zeichenfolge mit der Länge 0 (null) oder ein Wert, der nur aus Leerzeichen besteht.</exception>
    ''' <exception cref="ArgumentNullException">Wenn ein übergebener Parameter den Wert <c>Null</c> hat.</exception>
    ''' <remarks>
    ''' Wenn <paramref name="conn"/> geschlossen ist, so wird die Verbindung 
    ''' temporär geöffnet und später wieder geschlossen.
    ''' Wenn <paramref name="tx"/> nicht <c>Null</c> ist,
    ''' wird nichts unternommen. Wenn <paramref name="tx"/> bei Fehlern <c>Null</c> ist, 
    ''' wird die interne Transaktion zurückgerollt und Fehler weitergeleitet.
    ''' </remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function ExecuteReader(ByVal sqlStr As String,
                                         ByVal conn As SqlConnection,
                                         ByVal tx As SqlTransaction,
                                         Optional ByVal commandTimeout As Integer = 30,
                                         Optional ByVal parameters As IEnumerable(Of SqlParameter) = Nothing) As SqlDataReader
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then
            Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        End If

        If conn Is Nothing Then
            Throw New ArgumentNullException("conn")
        End If

        ' Verbindungszustand ermitteln
        Dim connState As ConnectionState = conn.State

        Try
            ' Datenbank von SQL öffnen
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Open()
            End If
        Catch ex As Exception
            Throw
        End Try

        Dim cmd As SqlCommand
        Try
            cmd = CreateCommand(sqlStr, conn, tx, commandTimeout, parameters)
            ' The connection stays open because the returned reader needs it. Closing the reader
            ' closes the connection only if this call opened it. No own transaction is started. With tx = Nothing on a
            ' connection that already has a local transaction, SqlClient refuses to run the
            ' command.
            If Not connState.HasFlag(ConnectionState.Open) Then
                ExecuteReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Else
                ExecuteReader = cmd.ExecuteReader()
            End If
        Catch ex As Exception
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Close()
            End If
            Throw
        End Try
    End Function
#End Region

#Region "CreateCommand"
    Private Shared Function CreateCommand(ByVal sqlStr As String,
                                          ByVal conn As SqlConnection,
                                          ByVal transaction As SqlTransaction,
                                          Optional ByVal commandTimeout As Integer = 30,
                                          Optional ByVal parameters As IEnumerable(Of SqlParameter) = Nothing) As SqlCommand
        If sqlStr Is Nothing OrElse String.IsNullOrWhiteSpace(sqlStr) Then
            Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sqlStr")
        End If

        If conn Is Nothing Then
            Throw New ArgumentNullException("conn")
        End If

        Dim cmd As New SqlCommand(sqlStr, conn, transaction)
        If parameters IsNot Nothing Then
            For Each param As SqlParameter In parameters
                ' The SqlParameter objects are added as they are. A parameter can belong to only
                ' one SqlParameterCollection, so passing the same instances to a second call
                ' throws while the first command still holds them.
                cmd.Parameters.Add(param)
            Next param
        End If

        ' SqlCommand treats 0 as no time limit and throws ArgumentException for negative values.
        cmd.CommandTimeout = commandTimeout
        Return cmd
    End Function
#End Region

#Region "Lade Table"
    ''' <summary>
    ''' Erstellt anhand der angegebenen SQL-Daten (normales SQL-Statement) die Tabelle.
    ''' </summary>
    ''' <param name="dt">Die Tabelle, in welche man die Daten laden möchte.</param>
    ''' <param name="sql"></param>
    ''' <param name="conn">Verbindung zur Datenbank.</param>
    ''' <param name="tx">Transaktions-Kontext, in welchem die Daten geladen werden sollen.</param>
    ''' <param name="missingSchemaAction">Bestimmt wie sich der DataAdapter verhalten soll, wenn bereits ein Schema vorhanden ist.</param>
    ''' <param name="acceptChanges">Wenn <c>False</c>, ändert sich beim laden der Daten der Status des RowState nicht.</param>
    ''' <returns>die befüllte DataTable</returns>
    ''' <exception cref="ArgumentException">Das Argument sql enthält den Wert nothing, Eine Zeichenfolge mit der Länge 0 (null) oder ein Wert, der nur aus Leerzeichen besteht.</exception>
    ''' <exception cref="ArgumentNullException">Wenn ein übergebener Parameter den Wert <c>Null</c> hat.</exception>
    ''' <exception cref="InvalidOperationException">Beim holen der Informationen ist ein Fehler aufgetretten.</exception>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal dt As DataTable,
                                         ByVal sql As String,
                                         ByVal conn As Object,
                                         ByVal tx As Object,
                                         ByVal missingSchemaAction As MissingSchemaAction,
                                         ByVal acceptChanges As Boolean) As DataTable
        ' DirectCast lets Nothing through unchanged and throws InvalidCastException for any other
        ' type.
        Return LoadFromTable(dt, sql, DirectCast(conn, SqlConnection), DirectCast(tx, SqlTransaction), missingSchemaAction, acceptChanges)
    End Function
    
    ''' <summary>
    ''' Erstellt anhand der angegebenen SQL-Daten (normales SQL-Statement) die Tabelle.
    ''' </summary>
    ''' <param name="dt">Die Tabelle, in welche man die Daten laden möchte.</param>
    ''' <param name="sql"></param>
    ''' <param name="conn">Verbindung zur Datenbank.</param>
    ''' <param name="tx">Transaktions-Kontext, in welchem die Daten geladen werden sollen.</param>
    ''' <param name="missingSchemaAction">Bestimmt wie sich der DataAdapter verhalten soll, wenn bereits ein Schema vorhanden ist.</param>
    ''' <param name="acceptChanges">Wenn <c>False</c>, ändert sich beim laden der Daten der Status des RowState nicht.</param>
    ''' <returns>die befüllte DataTable</returns>
    ''' <exception cref="ArgumentException">Das Argument sql enthält den Wert nothing, Eine Zeichenfolge mit der Länge 0 (null) oder ein Wert, der nur aus Leerzeichen besteht.</exception>
    ''' <exception cref="ArgumentNullException">Wenn ein übergebener Parameter den Wert <c>Null</c> hat.</exception>
    ''' <exception cref="InvalidOperationException">Beim holen der Informationen ist ein Fehler aufgetretten.</exception>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal dt As DataTable,
                                         ByVal sql As String,
                                         ByVal conn As SqlConnection,
                                         ByVal tx As SqlTransaction,
                                         ByVal missingSchemaAction As MissingSchemaAction,
                                         ByVal acceptChanges As Boolean) As DataTable
        ' Unlike the Execute methods, only Nothing and "" are rejected here. Whitespace-only text
        ' fails later inside Fill.
        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then
            Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sql")
        End If

        If conn Is Nothing Then
            Throw New ArgumentException("Objekt muss instanziert sein.", "conn")
        End If

        ' Verbindungszustand ermitteln
        Dim connState As ConnectionState = conn.State

        Try
            ' Datenbank von SQL öffnen
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Open()
            End If
        Catch ex As Exception
            Throw
        End Try

        Dim transaction As SqlTransaction = tx
        If transaction Is Nothing Then
            transaction = conn.BeginTransaction()
        End If

        Try
            If dt Is Nothing Then
                ' When dt is Nothing, a new table with invariant culture is created and returned.
                ' The caller must use the return value.
                dt = New DataTable()
                dt.Locale = System.Globalization.CultureInfo.InvariantCulture
            End If

            Using adapter As New SqlDataAdapter(sql, conn)
                adapter.MissingSchemaAction = missingSchemaAction
                ' With False, the loaded rows stay Added. A later StoreTable would then insert
                ' them again.
                adapter.AcceptChangesDuringFill = acceptChanges
                adapter.SelectCommand.Transaction = transaction
                ' This overload always waits up to 120 seconds. The DataSet overload keeps the
                ' SqlCommand default of 30.
                adapter.SelectCommand.CommandTimeout = 120

                adapter.Fill(dt)
            End Using

            If tx Is Nothing Then
                transaction.Commit()
            End If
        Catch ex As Exception
            If tx Is Nothing Then
                transaction.Rollback()
            End If

            ' Every failure, including SQL errors, reaches the caller as InvalidOperationException
            ' with the original as InnerException. The DataSet overload rethrows the original
            ' exception unchanged.
            Throw New InvalidOperationException("LoadFromTable - Fehler beim laden der Daten aus der Datenbank:" & vbCrLf & ex.Message, ex)
        Finally
            ' Konnte Datenbank verbunden werden,
            ' so Datenbank wieder abtrennen 
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Close()
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Erstellt anhand der angegebenen SQL-Daten (normales SQL-Statement) die Tabelle.
    ''' </summary>
    ''' <param name="ds">DataSet</param>
    ''' <param name="tableName">Name der DataTable</param>
    ''' <param name="sql"></param>
    ''' <param name="conn">Verbindung zur Datenbank.</param>
    ''' <param name="tx">Transaktions-Kontext, in welchem die Daten geladen werden sollen.</param>
    ''' <param name="acceptChanges">Wenn <c>False</c>, ändert sich beim laden der Daten der Status des RowState nicht.</param>
    ''' <returns>das befüllte <c>DataSet</c></returns>
    ''' <exception cref="ArgumentException">Das Argument sql enthält den Wert nothing, Eine Zeichenfolge mit der Länge 0 (null) oder ein Wert, der nur aus Leerzeichen besteht.</exception>
    ''' <exception cref="ArgumentNullException">Wenn ein übergebener Parameter den Wert <c>Null</c> hat.</exception>
    ''' <exception cref="InvalidOperationException">Beim holen der Informationen ist ein Fehler aufgetretten.</exception>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal ds As DataSet,
                                         ByVal tableName As String,
                                         ByVal sql As String,
                                         ByVal conn As SqlConnection,
                                         ByVal tx As SqlTransaction,
                                         ByVal acceptChanges As Boolean) As DataSet
        ' AddWithKey also loads primary key information, so a later Fill into the same table
        ' merges rows by key instead of appending duplicates.
        Return LoadFromTable(ds, tableName, sql, conn, tx, MissingSchemaAction.AddWithKey, acceptChanges)
    End Function

    ''' <summary>
    ''' Erstellt anhand der angegebenen SQL-Daten (normales SQL-Statement) die Tabelle.
    ''' </summary>
    ''' <param name="ds">DataSet</param>
    ''' <param name="tableName">Name der DataTable</param>
    ''' <param name="sql"></param>
    ''' <param name="conn">Verbindung zur Datenbank.</param>
    ''' <param name="tx">Transaktions-Kontext, in welchem die Daten geladen werden sollen.</param>
    ''' <param name="missingSchemaAction">Bestimmt wie sich der DataAdapter verhalten soll, wenn bereits ein Schema vorhanden ist.</param>
    ''' <param name="acceptChanges">Wenn <c>False</c>, ändert sich beim laden der Daten der Status des RowState nicht.</param>
    ''' <returns>das befüllte <c>DataSet</c></returns>
    ''' <exception cref="ArgumentException">Das Argument sql enthält den Wert nothing, Eine Zeichenfolge mit der Länge 0 (null) oder ein Wert, der nur aus Leerzeichen besteht.</exception>
    ''' <exception cref="ArgumentNullException">Wenn ein übergebener Parameter den Wert <c>Null</c> hat.</exception>
    ''' <exception cref="InvalidOperationException">Beim holen der Informationen ist ein Fehler aufgetretten.</exception>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal ds As DataSet,
                                         ByVal tableName As String,
                                         ByVal sql As String,
                                         ByVal conn As Object,
                                         ByVal tx As Object,
                                         ByVal missingSchemaAction As MissingSchemaAction,
                                         ByVal acceptChanges As Boolean) As DataSet
        Return LoadFromTable(ds, tableName, sql, DirectCast(conn, SqlConnection), DirectCast(tx, SqlTransaction), missingSchemaAction, acceptChanges)
    End Function
    
    ''' <summary>
    ''' Erstellt anhand der angegebenen SQL-Daten (normales SQL-Statement) die Tabelle.
    ''' </summary>
    ''' <param name="ds">DataSet</param>
    ''' <param name="tableName">Name der DataTable</param>
    ''' <param name="sql"></param>
    ''' <param name="conn">Verbindung zur Datenbank.</param>
    ''' <param name="tx">Transaktions-Kontext, in welchem die Daten geladen werden sollen.</param>
    ''' <param name="missingSchemaAction">Bestimmt wie sich der DataAdapter verhalten soll, wenn bereits ein Schema vorhanden ist.</param>
    ''' <param name="acceptChanges">Wenn <c>False</c>, ändert sich beim laden der Daten der Status des RowState nicht.</param>
    ''' <returns>das befüllte <c>DataSet</c></returns>
    ''' <exception cref="ArgumentException">Das Argument sql enthält den Wert nothing, Eine Zeichenfolge mit der Länge 0 (null) oder ein Wert, der nur aus Leerzeichen besteht.</exception>
    ''' <exception cref="ArgumentNullException">Wenn ein übergebener Parameter den Wert <c>Null</c> hat.</exception>
    ''' <exception cref="System.InvalidOperationException">Beim holen der Informationen ist ein Fehler aufgetretten.</exception>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadFromTable(ByVal ds As DataSet,
                                         ByVal tableName As String,
                                         ByVal sql As String,
                                         ByVal conn As SqlConnection,
                                         ByVal tx As SqlTransaction,
                                         ByVal missingSchemaAction As MissingSchemaAction,
                                         ByVal acceptChanges As Boolean) As DataSet

        If tableName Is Nothing OrElse String.IsNullOrEmpty(tableName) Then
            Throw New ArgumentException("Es wurde keinen Tabellen-Namen angegeben!", "tableName")
        End If

        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then
            Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sql")
        End If

        If conn Is Nothing Then
            Throw New ArgumentException("Objekt muss instanziert sein.", "conn")
        End If

        ' Verbindungszustand ermitteln
        Dim connState As ConnectionState = conn.State

        Try
            ' Datenbank von SQL öffnen
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Open()
            End If
        Catch ex As Exception
            Throw
        End Try

        Dim transaction As SqlTransaction = tx
        If transaction Is Nothing Then
            transaction = conn.BeginTransaction()
        End If

        Try
            If ds Is Nothing Then
                ds = New DataSet
                ' A new DataSet is created only when ds is Nothing. The caller gets it back
                ' through the return value.
                ds.Locale = System.Globalization.CultureInfo.InvariantCulture
            End If

            Using adapter = New SqlDataAdapter(sql, conn)
                adapter.MissingSchemaAction = missingSchemaAction
                adapter.AcceptChangesDuringFill = acceptChanges
                adapter.SelectCommand.Transaction = transaction

                ' Fill creates the table tableName in ds if it is missing, or adds rows to the
                ' existing one. Since conn is open here, Fill leaves it open.
                adapter.Fill(ds, tableName)
            End Using

            If tx Is Nothing Then
                transaction.Commit()
            End If
        Catch ex As Exception
            If tx Is Nothing Then
                transaction.Rollback()
            End If

            Throw
        Finally
            ' Konnte Datenbank verbunden werden,
            ' so Datenbank wieder abtrennen
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Close()
            End If
        End Try

        Return ds
    End Function
#End Region


    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function LoadSchemaFromTable(ByVal tablename As String,
                                               ByVal sql As String,
                                               ByVal conn As SqlConnection) As DataTable
        If tablename Is Nothing OrElse String.IsNullOrEmpty(tablename) Then
            Throw New ArgumentException("Es wurde keinen Tabellen-Namen angegeben!", "tableName")
        End If

        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then
            Throw New ArgumentException("Es wurde keinen SQL-Statemant angegeben!", "sql")
        End If

        If conn Is Nothing Then
            Throw New ArgumentException("Objekt muss instanziert sein.", "conn")
        End If

        ' Verbindungszustand ermitteln
        Dim connState As ConnectionState = conn.State

        Try
            ' Datenbank von SQL öffnen
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Open()
            End If
        Catch ex As Exception
            Throw
        End Try

        Dim dt As New DataTable(tablename)

        Try
            Using adapter = New SqlDataAdapter(sql, conn)
                ' FillSchema reads only the column and key information, without rows.
                ' SchemaType.Source keeps the server's column names. No transaction is set, so
                ' conn must not hold a pending one.
                adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                adapter.AcceptChangesDuringFill = True

                ' Nur Schema dt laden. ''
                adapter.FillSchema(dt, SchemaType.Source)
            End Using
        Catch ex As Exception
            Throw
        Finally
            ' Konnte Datenbank verbunden werden,
            ' so Datenbank wieder abtrennen
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Close()
            End If
        End Try

        Return dt
    End Function

#Region "Speichere DataSet bzw. Table"
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTables(ByVal ds As DataSet,
                                       ByVal tableNames As String(),
                                       ByVal sqls As String(),
                                       ByVal conflictOption As ConflictOption,
                                       ByVal conn As SqlConnection,
                                       ByVal tx As SqlTransaction) As Boolean
        Dim ret As Boolean = False

        ' A missing DataSet counts as nothing to save and is reported as success.
        If ds Is Nothing Then
            Return True
        End If

        If tableNames Is Nothing OrElse tableNames.Length <= 0 Then
            Throw New ArgumentException("Es wurden keine Tabellen-Namen angegeben!", "tableNames")
        End If

        If sqls Is Nothing OrElse sqls.Length <= 0 Then
            Throw New ArgumentException("Es wurden keine SQL-Statemants angegeben!", "sqls")
        End If

        If conn Is Nothing Then
            Throw New ArgumentException("Objekt muss instanziert sein.", "conn")
        End If

        ' Verbindungszustand ermitteln
        Dim connState As ConnectionState = conn.State

        Try
            ' Datenbank von SQL öffnen
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Open()
            End If
        Catch ex As Exception
            Throw
        End Try

        Dim transaction As SqlTransaction = tx
        If transaction Is Nothing Then
            transaction = conn.BeginTransaction()
        End If

        Try
            ' Speichern der Daten 
            For i As Integer = 0 To tableNames.Length - 1
                ' sqls(i) belongs to tableNames(i), so sqls needs at least as many entries as
                ' tableNames. A name that is not in ds gives Nothing, and StoreTable then throws
                ' ArgumentException. Every table is saved with sourceIdx 0.
                ret = StoreTable(ds.Tables(tableNames(i)), sqls(i), conflictOption, conn, transaction, 0)
                If Not ret Then
                    ' Returning here still runs the Finally block, so a connection opened by this
                    ' call is closed.
                    If tx Is Nothing Then
                        transaction.Rollback()
                    End If
                    Return False
                End If
            Next

            If tx Is Nothing Then
                transaction.Commit()
            End If

            ret = True
        Catch ex As System.Data.DBConcurrencyException
            ' A concurrency conflict in any table shows the dialog and makes the method return
            ' False instead of throwing.
            ShowDBConcurrencyException(ex)
        Catch ex As Exception
            If tx Is Nothing Then
                transaction.Rollback()
            End If
            Throw
        Finally
            ' Konnte Datenbank verbunden werden,
            ' so Datenbank wieder abtrennen '
            ' "Datenbankverbindung beenden, wen nicht extern geöffnet" ''
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Close()
            End If
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Speichert die Tabelle in der Datenbank
    ''' </summary>
    ''' <param name="dataTable">Die Tabelle, welche gespeichert werden soll</param>
    ''' <param name="sql">SQL-Statement zum Laden der Daten</param>
    ''' <param name="conflictOption">Bestimmen, wie Constraint-Verletzungen und 
    '''  Änderungen an doppelten Datensätzen verarbeitet werden.</param>
    ''' <param name="conn">Datenbankverbindung</param>
    ''' <param name="tx">Transaktions-Kontext</param>
    ''' <returns>True wenn erfolgreich gespeichert, sonst false</returns>
    ''' <exception cref="ArgumentException">Es wurde keine Tabelle angegeben.</exception>
    ''' <exception cref="ArgumentException">Es wurde keinen oder keinen defininierten SQL-Statemant angegeben.</exception>
    ''' <exception cref="ArgumentException">Objekt muss instanziert sein.</exception>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTable(ByVal dataTable As DataTable,
                                      ByVal sql As String,
                                      ByVal conflictOption As ConflictOption,
                                      ByVal conn As Object,
                                      ByVal tx As Object,
                                      Optional ByVal sourceIdx As Integer = 0) As Boolean
        Return StoreTable(dataTable, sql, conflictOption, DirectCast(conn, SqlConnection), DirectCast(tx, SqlTransaction), sourceIdx)
    End Function
    
    ''' <summary>
    ''' Speichert die Tabelle in der Datenbank
    ''' </summary>
    ''' <param name="dataTable">Die Tabelle, welche gespeichert werden soll</param>
    ''' <param name="sql">SQL-Statement zum Laden der Daten</param>
    ''' <param name="conflictOption">Bestimmen, wie Constraint-Verletzung und 
    '''  Änderungen an doppelten Datensätzen verarbeitet werden.</param>
    ''' <param name="conn">Datenbankverbindung</param>
    ''' <param name="tx">Transaktions-Kontext</param>
    ''' <returns>True wenn erfolgreich gespeichert, sonst false</returns>
    ''' <exception cref="ArgumentException">Es wurde keine Tabelle angegeben.</exception>
    ''' <exception cref="ArgumentException">Es wurde keinen oder keinen defininierten SQL-Statemant angegeben.</exception>
    ''' <exception cref="ArgumentException">Objekt muss instanziert sein.</exception>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTable(ByVal dataTable As DataTable,
                                      ByVal sql As String,
                                      ByVal conflictOption As ConflictOption,
                                      ByVal conn As SqlConnection,
                                      ByVal tx As SqlTransaction,
                                      ByVal sourceIdx As Integer) As Boolean
        Dim ret As Boolean = False

        If dataTable Is Nothing Then
            Throw New ArgumentException("Es wurden keine Tabelle angegeben!", "dataTable")
        End If

        If sql Is Nothing OrElse sql.Length <= 0 Then
            Throw New ArgumentException("Es wurde kein SQL-Statemant angegeben!", "sql")
        End If

        If conn Is Nothing Then
            Throw New ArgumentException("Objekt muss instanziert sein.", "conn")
        End If

        ' Verbindungszustand ermitteln
        Dim connState As ConnectionState = conn.State

        Try
            ' Datenbank von SQL öffnen
            If Not connState.HasFlag(ConnectionState.Open) Then
                conn.Open()
            End If
        Catch ex As Exception
            Throw
        End Try

        Dim transaction As SqlTransaction = tx
        If transaction Is Nothing Then
            transaction = conn.BeginTransaction()
        End If

        Dim handler As SqlRowUpdatedEventHandler = Nothing
        ' Setup adapter information  ''
        Using adapter = New SqlDataAdapter(sql, conn)
            Try
                ' The identity handler is attached only when the table has an AutoIncrement
                ' column.
                If (HasAutoId(dataTable)) Then
                    ' Setup the event handler to catch the autoincrement values '''
                    handler = New SqlRowUpdatedEventHandler(AddressOf OnCustRowUpdated)
                    AddHandler adapter.RowUpdated, handler
                End If

                ' forFill False maps the table's source name to dataTable.TableName, which is the
                ' name the Update calls use.
                CreateMapping(adapter, dataTable, False, sourceIdx)

                adapter.SelectCommand.Transaction = transaction

                ' Setting MissingMappingAction to Ignore is of signifigant importance.
                ' It causes the DataAdapter to decide on field inclusion based on the table
                ' column name instead of the default Unmapped behavior that assumes the proper
                ' column ordinals will be used otherwise.
                adapter.MissingSchemaAction = MissingSchemaAction.Error
                adapter.MissingMappingAction = MissingMappingAction.Ignore

                ' AcceptChangesDuringUpdate is off, so saved rows keep their RowState after each
                ' Update call. The Select calls below therefore still see rows from earlier
                ' batches, and after a rollback the table still holds every pending change. The
                ' caller has to call AcceptChanges once the save has succeeded.
                adapter.AcceptChangesDuringUpdate = False

                ' Without the SqlCommandBuilder this line would fail  ''
                Dim buildCommands As New SqlCommandBuilder(adapter)
                ' SqlCommandBuilder builds the INSERT, UPDATE and DELETE commands from the SELECT
                ' in sql. That SELECT must return a primary key or unique column, or updates and
                ' deletes cannot be generated. The ConflictOption sets which original values go
                ' into the WHERE clause. When an update or delete hits zero rows, this raises
                ' DBConcurrencyException.
                buildCommands.ConflictOption = conflictOption
                buildCommands.QuotePrefix = "["
                buildCommands.QuoteSuffix = "]"

                Dim rows() As DataRow

                ' Gelöschte Datensätze '
                rows = dataTable.Select(Nothing, Nothing, DataViewRowState.Deleted)
                ' The batches run in this order: deletes, then inserts, then modifications.
                ' Because deletes go first, a new row can take over a unique key value that a
                ' deleted row held in the same save.
                adapter.Update(rows)

                ' Neue Datensätze '
                rows = dataTable.Select(Nothing, Nothing, DataViewRowState.Added)
                adapter.Update(rows)

                ' Geänderte Datensätze '
                rows = dataTable.Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent)
                adapter.Update(rows)

                ' Abschluss beim Einsatz einer eigenen Transaktion '
                If tx Is Nothing Then
                    transaction.Commit()
                End If

                ret = True
            Catch ex As System.Data.DBConcurrencyException
                If tx Is Nothing Then
                    transaction.Rollback()
                End If
                ShowDBConcurrencyException(ex)
            Catch ex As Exception
                ' Es kam zum Fehler, Rollback der Transaktion '
                ' "Abschluss beim Einsatz einer eigenen Transaktion "  ''
                If tx Is Nothing Then
                    transaction.Rollback()
                End If
                Throw
            Finally
                ' Konnte Datenbank verbunden werden,
                ' so Datenbank wieder abtrennen '
                ' "Datenbankverbindung beenden, wen nicht extern geöffnet" ''
                If Not connState.HasFlag(ConnectionState.Open) Then
                    conn.Close()
                End If

                ' OnCustRowUpdated is Shared, so the handler is detached explicitly once the save
                ' is finished.
                If handler IsNot Nothing Then
                    RemoveHandler adapter.RowUpdated, handler
                End If
            End Try
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' Speichert die Daten
    ''' </summary>
    ''' <param name="ds">DataSet</param>
    ''' <param name="tableName">Name der zu speichernden Tabelle</param>
    ''' <param name="sql">SQL-Statement zum Laden bzw. speichern der Daten</param>
    ''' <param name="conflictOption">Bestimmen, wie Constraint-Verletzung und 
    '''  Änderungen an doppelten Datensätzen verarbeitet werden.</param>
    ''' <param name="conn"></param>
    ''' <param name="tx">Transaktions-Kontext, in der Daten gespeichert werden sollen.</param>
    ''' <returns>True wenn erfolgreich gespeichert, sonst false</returns>
    ''' <exception cref="ArgumentException">Es wurden keinen Tabellen-Namen angegeben.</exception>
    ''' <exception cref="ArgumentException">Es wurden keinen SQL-Statemant angegeben.</exception>
    ''' <exception cref="ArgumentException">Objekt muss instanziert sein.</exception>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function StoreTable(ByVal ds As DataSet,
                                      ByVal tableName As String,
                                      ByVal sql As String,
                                      ByVal conflictOption As ConflictOption,
                                      ByVal conn As SqlConnection,
                                      ByVal tx As SqlTransaction,
                                      Optional ByVal sourceIdx As Integer = 0) As Boolean
        Dim ret As Boolean = False

        ' A missing DataSet counts as nothing to save and is reported as success.
        If ds Is Nothing Then
            Return True
        End If

        If tableName Is Nothing OrElse tableName.Length <= 0 Then
            Throw New ArgumentException("Es wurden keine Tabellen-Namen angegeben!", "tableName")
        End If

        If sql Is Nothing OrElse sql.Length <= 0 Then
            Throw New ArgumentException("Es wurden keine SQL-Statemants angegeben!", "sql")
        End If

        If conn Is Nothing Then
            Throw New ArgumentException("Objekt muss instanziert sein.", "conn")
        End If

        ' Speichern der Daten 
        ret = StoreTable(ds.Tables(tableName), sql, conflictOption, conn, tx, sourceIdx)

        Return ret
    End Function
#End Region

    Public Shared Sub CreateMapping(ByRef adapter As SqlDataAdapter, ByVal table As DataTable, ByVal forFill As Boolean, ByVal sourceIdx As Integer)
        If adapter Is Nothing Then
            Throw New ArgumentNullException("adapter")
        End If

        If table Is Nothing Then
            Throw New ArgumentNullException("table")
        End If

        Try
            If table.ExtendedProperties.Contains("Source") Then
                ' clear Mapping: als Vorbereitung  ''
                adapter.TableMappings.Clear()

                Dim tableMapping As DataTableMapping
                ' A blank table source leaves TableMappings empty, because they were cleared
                ' above.
                Dim source As String = table.ExtendedProperties.GetSource(sourceIdx)
                If Not String.IsNullOrWhiteSpace(source) Then
                    If forFill = True Then
                        ' For filling, the table name maps to itself. For saving, the source name
                        ' maps to the DataTable name.
                        tableMapping = adapter.TableMappings.Add(table.TableName, table.TableName)
                    Else
                        tableMapping = adapter.TableMappings.Add(source, table.TableName)
                    End If

                    For Each col As DataColumn In table.Columns
                        ' Every column needs a "Source" property, or the whole mapping fails. A
                        ' column whose source is blank gets no mapping. Together with
                        ' MissingMappingAction.Ignore, that column is then left out of the save.
                        If col.ExtendedProperties.Contains("Source") Then
                            source = col.ExtendedProperties.GetSource(sourceIdx)
                            If Not String.IsNullOrWhiteSpace(source) Then
                                tableMapping.ColumnMappings.Add(source, col.ColumnName)
                            End If
                        Else
                            Throw New InvalidOperationException("Es wurde keine ""Source"" für die Spalte """ & col.ColumnName & """ im Schema angegeben!")
                        End If
                    Next col
                End If
            Else
                Throw New InvalidOperationException("Es wurde keine ""Source"" für die Tabelle """ & table.TableName & """ im Schema angegeben!")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Shared Function HasAutoId(ByVal table As DataTable) As Boolean
        If table Is Nothing Then
            Return False
        End If

        For Each c As DataColumn In table.Columns
            If c.AutoIncrement Then
                Return True
            End If
        Next c

        Return False
    End Function
    
    Private Shared Function GetAutoIncrementColumn(ByVal table As DataTable) As DataColumn
        If table Is Nothing Then
            Return Nothing
        End If

        For Each c As DataColumn In table.Columns
            If c.AutoIncrement Then
                Return c
            End If
        Next c

        Return Nothing
    End Function

    ' Handle the event        ''
    Private Shared Sub OnCustRowUpdated(ByVal sender As Object, ByVal args As SqlRowUpdatedEventArgs)
        ' This runs only for inserts that succeeded. SELECT @@IDENTITY runs on the insert's own
        ' connection and transaction, so it reads that session's last identity value. The value
        ' goes into the first AutoIncrement column of the row. If the table has several
        ' AutoIncrement columns, the others stay unchanged.
        If args.Status = UpdateStatus.Continue AndAlso args.StatementType = StatementType.Insert Then
            ' Abrufen der Identitätswerts       ''
            Dim outerIdentity As Integer = CInt(New SqlCommand("SELECT @@IDENTITY", args.Command.Connection, args.Command.Transaction).ExecuteScalar())

            ' Aktualisieren der AutoIncrement-Spalte des Datensatzes  ''
            args.Row(GetAutoIncrementColumn(args.Row.Table)) = outerIdentity
        End If
    End Sub

#Region "Anzeige bei DBConcurrencyException"
    ''' <summary>
    ''' Zeigt ein Dialog an, in welchem Informationen zu den aufgetretenen
    ''' Synchronisierungs-Fehlern angezeigt werden.
    ''' </summary>
    ''' <param name="ex">Eine System.Data.DBConcurrencyException-Instanz</param>
    Private Shared Sub ShowDBConcurrencyException(ByVal ex As System.Data.DBConcurrencyException)
        Using dlg As New DBConcurrencyExceptionDialog
            ' CopyToRows needs an array with room for at least RowCount rows.
            Dim errorRows(ex.RowCount - 1) As DataRow
            ex.CopyToRows(errorRows)

            ' Columns 0 to 2 are left out. Headers and cells both start at index 3, so they stay
            ' aligned. Changing one loop start means changing the other.
            For i As Integer = 3 To errorRows(0).Table.Columns.Count - 1
                dlg.dgvErrorRows.Columns.Add(errorRows(0).Table.Columns(i).ColumnName, errorRows(0).Table.Columns(i).Caption)
            Next

            For i As Integer = 0 To ex.RowCount - 1
                Using xRow As New DataGridViewRow
                    ' Index 3, da nur die Daten aus der "Prozessdatei" anzuzeigen sind.
                    For x As Integer = 3 To errorRows(0).Table.Columns.Count - 1
                        Using xCell As New DataGridViewTextBoxCell()
                            Dim rowVersion As DataRowVersion = If(errorRows(i).RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                            xCell.Value = errorRows(i)(x, rowVersion)

                            ' A cell turns red when the string form of its Original and Current
                            ' values differs, for example 5 versus "7" for a value the user
                            ' changed.
                            If errorRows(i)(x, DataRowVersion.Original).ToString <> errorRows(i)(x, rowVersion).ToString Then
                                xCell.Style.BackColor = Drawing.Color.Red
                            End If

                            xRow.Cells.Add(xCell)
                        End Using
                    Next

                    dlg.dgvErrorRows.Rows.Add(xRow)
                End Using
            Next

            ' ShowDialog is modal, so the save method returns only after the user closes the
            ' dialog.
            dlg.ShowDialog()
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Führt das Statement aus und liefert die SpaltenID der ersten Zeile des Ergebnisses.
    ''' </summary>
    ''' <param name="sql">Statement zum Erfragen der Spalten-ID</param>
    ''' <param name="conn">Verbindung zur Datenbank.</param>
    ''' <returns>ObjekId</returns>
    ''' <exception cref="ArgumentException">Das Argument sql enthält den Wert nothing, Eine Zeichenfolge mit der Länge 0 (null) oder ein Wert, der nur aus Leerzeichen besteht.</exception>
    ''' <exception cref="ArgumentException">Es wurde keine Verbindung zur Datenbak angegeben</exception>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function GetTableId(ByVal sql As String, ByVal conn As SqlConnection) As Integer
        Dim cmd As New SqlCommand(sql, conn)

        Using cmd
            Dim iID As Object = cmd.ExecuteScalar
            ' ExecuteScalar gives Nothing for an empty result, and CInt(Nothing) is 0. So both no
            ' row and a NULL first cell yield 0. conn must already be open, because this method
            ' does not open it.
            If (IsDBNull(iID) = True) Then
                Return 0
            End If

            Return CInt(iID)
        End Using
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function TestSQLStatement(ByVal sql As String, ByVal conn As SqlConnection) As Boolean
        If sql Is Nothing OrElse String.IsNullOrEmpty(sql) Then
            Throw New ArgumentException("Es wurde kein SQL-Statement angegeben!", "sql")
        End If

        If conn Is Nothing Then
            Throw New ArgumentException("Es wurde keine Verbindung zur Datenbank angegeben!", "conn")
        End If

        ' The statement is really executed, not only parsed. Data-changing statements take effect
        ' without any transaction.
        Dim connState As ConnectionState = conn.State
        If Not connState.HasFlag(ConnectionState.Open) Then
            ' Verbindung zur Datenbank aufnehmen.
            conn.Open()
        End If

        Using cmd As New SqlCommand(sql, conn)
            Try
                cmd.ExecuteScalar()
            Catch ex As Exception
                Throw
            Finally
                ' The connection is closed here only if this method opened it. The method
                ' either returns True or throws. It never returns False.
                If Not connState.HasFlag(ConnectionState.Open) Then
                    conn.Close()
                End If
            End Try
        End Using

        Return True
    End Function

    Public Shared Sub CreateMapping(ByRef sqlBlkCopy As SqlBulkCopy, ByVal table As DataTable, Optional ByVal sourceIdx As Integer = 0)
        If sqlBlkCopy Is Nothing Then
            Throw New ArgumentNullException("sqlBlkCopy")
        End If

        If table Is Nothing Then
            Throw New ArgumentNullException("table")
        End If

        Try
            If table.ExtendedProperties.Contains("Source") Then
                ' clear Mapping: als Vorbereitung  ''
                sqlBlkCopy.ColumnMappings.Clear()

                Dim source As String = table.ExtendedProperties.GetSource(sourceIdx)
                ' Columns are mapped only when the table's source for sourceIdx is not blank.
                ' Otherwise the mappings stay cleared.
                If Not String.IsNullOrWhiteSpace(source) Then
                    For Each col As DataColumn In table.Columns
                        If col.ExtendedProperties.Contains("Source") Then
                            source = col.ExtendedProperties.GetSource(sourceIdx)
                            If Not String.IsNullOrWhiteSpace(source) Then
                                ' The direction is the reverse of the adapter mapping. For
                                ' SqlBulkCopy the DataTable column is the source and the "Source"
                                ' value names the destination column on the server.
                                sqlBlkCopy.ColumnMappings.Add(col.ColumnName, source)
                            End If
                        Else
                            Throw New InvalidOperationException("Es wurde keine ""Source"" für die Spalte """ & col.ColumnName & """ im Schema angegeben!")
                        End If
                    Next col
                End If
            Else
                Throw New InvalidOperationException("Es wurde keine ""Source"" für die Tabelle """ & table.TableName & """ im Schema angegeben!")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
