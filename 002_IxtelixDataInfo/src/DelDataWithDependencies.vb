Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports Ixtelix.Core
Imports Ixtelix.Core.Logging
Imports System.Data.Common

''' <summary>
''' Löschen von Daten inkl. allen abhängigen Daten
''' </summary>
Public Module DelDataWithDependencies
    ''' <summary>
    ''' Pairs a child table with the where-expression that selects its rows to delete; both
    ''' values must be non-blank.
    ''' </summary>
    Private Structure FkTblDelWhereExpr
        Public Sub New(fkTableName As String, delWhereExpr As String)
            If String.IsNullOrWhiteSpace(fkTableName) Then Throw New ArgumentNullException("fkTableName")
            If String.IsNullOrWhiteSpace(delWhereExpr) Then Throw New ArgumentNullException("delStmnt")
            Me._FkTableName = fkTableName
            Me._DelWhereExpr = delWhereExpr
        End Sub
        ''' <summary>
        ''' Der Name der untergeordneten Tabelle
        ''' </summary>
        Public ReadOnly Property FkTableName As String
        ''' <summary>
        ''' Der Where-Ausdruck
        ''' </summary>
        Public ReadOnly Property DelWhereExpr As String
    End Structure
    ''' <summary>
    ''' Löscht Daten (inkl. allen abhängigen Daten) aus der Datenbank und gibt zurück ob alles geklappt hat.
    ''' Die Funktion generiert alle erforderliche DELETE-Anweisungen und sortiert sie so dass sie in der richtigen 
    ''' Reihenfolge aufgerufen werden können, sodass keine Constraint verletzt wird.
    ''' </summary>
    ''' <param name="dbInfo">Die Datenbank Info</param>
    ''' <param name="tableName">Tabelle aus der Rows gel&ouml;scht werden</param>
    ''' <param name="whereExpression">Where Ausdr&uuml;ck um zu Filtern welche Rows gel&ouml;scht werden (ohne das Wort Where)</param>
    ''' <param name="transaction">Optional. Die Transaktion</param>
    ''' <param name="log">Optional, der Logger, Wenn nothing, dann wird der standard Logger verwendet</param>
    ''' <param name="debug">Optional, wenn True, dann wird im Log Debug-Level und die SQL generierten Statements 
    ''' in eine Datei in Temp (geschrieben)</param>
    ''' <returns>True wenn alles ok, sonst false; im Log wird dann der gesamte Fehler geloggt</returns>
    Public Function DeleteDataWithDependencies(dbInfo As DatabaseInfo,
                                           tableName As String,
                                           whereExpression As String,
       Optional transaction As DbTransaction = Nothing,
       Optional log As SimpleLogger = Nothing,
       Optional debug As Boolean = False) As Boolean

        If dbInfo Is Nothing Then Throw New ArgumentNullException("dbInfo")
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        If String.IsNullOrWhiteSpace(whereExpression) Then Throw New ArgumentNullException("whereExpression")

        If log Is Nothing Then log = InitLog(debug)

        dbInfo.Transaction = transaction
        log.InfoFormat("Lösche Daten aus der Tabelle ""{0}"" inklusive aller abhängigen Daten die den Kriterien ""{1}"" entsprechen", tableName, whereExpression)
        log.Info(StrDup(80, "="c))

        Try
            log.Trace("Generiere erforderliche DELETE-Statements...")
            Dim stmnts = GetDelSqlStmnts(dbInfo, tableName, whereExpression)
            ' When nothing matches, this returns True without opening a connection or
            ' transaction.
            If stmnts.Count = 0 Then
                log.Info("Keine Daten zum löschen gefunden.")
                Return True
            End If
            If debug Then WriteSqlFile(stmnts)
            log.InfoFormat("{0} DELETE-Statements erstellt", stmnts.Count)

            ' The original state is kept so the connection is closed afterwards only if this
            ' method opened it.
            Dim state As ConnectionState = dbInfo.Connection.State
            If Not state.HasFlag(ConnectionState.Open) Then dbInfo.Connection.Open()
            Dim dbTrans As DbTransaction = transaction
            ' Without a caller transaction, all statements run in one transaction owned by
            ' this method, so a failure partway through leaves no partial delete.
            If dbTrans Is Nothing Then dbTrans = dbInfo.Connection.BeginTransaction
            Dim rowsDeleted As Integer
            Try
                log.Info("Lösche Daten, resp. führe die DELETE-Statements aus...")
                Using dbCommand As DbCommand = dbInfo.CreateDbCommand(60)
                    If dbCommand Is Nothing Then Throw New InvalidOperationException("Command konnte nicht erstellt werden.")
                    dbCommand.CommandType = CommandType.Text
                    dbCommand.Transaction = dbTrans
                    For Each stmnt In stmnts
                        log.TraceFormat("Führe das Statement ""{0}"" aus...", stmnt)
                        dbCommand.CommandText = stmnt
                        Dim rowsDeleted2 = dbCommand.ExecuteNonQuery
                        ' ExecuteNonQuery can return -1 when the provider reports no row
                        ' count, so only positive counts are added to the total.
                        If rowsDeleted2 > 0 Then
                            rowsDeleted = rowsDeleted + rowsDeleted2
                            log.TraceFormat("{0} Zeilen gelöscht", rowsDeleted2)
                        End If
                    Next
                End Using

                ' A transaction passed in by the caller is neither committed nor rolled back
                ' here; that is left to the caller.
                If transaction Is Nothing Then dbTrans.Commit()
                log.InfoFormat("Insgesamt {0} Zeilen gelöscht", rowsDeleted)
                Return True
            Catch ex As Exception
                log.Fatal(ex)
                If transaction Is Nothing Then dbTrans.Rollback()
                Return False
            Finally
                If Not state.HasFlag(ConnectionState.Open) Then dbInfo.Connection.Close()
            End Try

        Catch ex As Exception
            log.Fatal(ex)
            Throw New InvalidOperationException("DeleteDataWithDependencies - Error: " & ex.Message, ex)
        End Try
    End Function

    Private Function InitLog(debug As Boolean) As SimpleLogger
        Dim log As SimpleLogger = SimpleLogger.Log
        log.FileName = SimpleLoggerBase.CreateFileName("DeleteDataWithDependencies", True, True)
        If debug Then log.WriteLogLevel = LogLevel.Debug
        log.DeleteLog()
        Return log
    End Function
    ''' <summary>
    ''' Schreibt die erstellen SQL-Statements in eine Datei im User Temp.
    ''' </summary>
    ''' <param name="stmnts">Die Statements die geschrieben werden sollen.</param>
    Private Sub WriteSqlFile(stmnts As List(Of String))
        If stmnts Is Nothing OrElse
       stmnts.Count = 0 Then Exit Sub
        Dim fileName = Path.Combine(Path.GetTempPath, "DeleteDataWithRels.sql")
        ' File.Delete does not throw when the file does not exist, so each debug run replaces
        ' the previous file.
        File.Delete(fileName)
        Using Sw As New StreamWriter(fileName, False, Encoding.UTF8)
            For Each stmnt In stmnts
                Sw.WriteLine(stmnt)
                ' GO separates the statements into batches, so the file can be run as a script
                ' in SQL Server tools.
                Sw.WriteLine("GO")
            Next
            Sw.Flush()
        End Using
    End Sub
    ''' <summary>
    ''' Gibt alle Delete-Befehle für die &uuml;bergebenen Daten zur&uuml;ck. Falls keine Daten vorhanfen sind, wird eine emty List zur&uuml;ckgegeben.
    ''' </summary>
    ''' <param name="dbInfo">Die Datenbank Info</param>
    ''' <param name="tableName">Der Name der Tabelle</param>
    ''' <param name="whereExpression"> Der Where Ausdruck (ohne das Schlüsselwort WHERE)</param>
    ''' <returns>Die Liste der Delete Statements in der richtigen Reihenfolge um es einfach abzuarbeiten.</returns>
    Public Function GetDelSqlStmnts(dbInfo As DatabaseInfo, tableName As String, whereExpression As String) As List(Of String)

        If dbInfo Is Nothing Then Throw New ArgumentNullException("dbInfo")
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        If String.IsNullOrWhiteSpace(whereExpression) Then Throw New ArgumentNullException("whereExpression")

        ' An unknown table name throws before any query runs.
        Dim tbl = dbInfo.ShemaTables.Find(tableName)
        If tbl Is Nothing Then Throw New InvalidOperationException(String.Format("Die Tabelle {0} konnte nicht gefunden werden.", tableName))

        Dim result As New List(Of String)()
        ' Tables with no matching rows add nothing, which also ends the recursion on that
        ' branch.
        If Not HasRows(dbInfo, tableName, whereExpression) Then Return result
        ' A table that no other table references needs no child lookup, so only its own DELETE
        ' is emitted.
        If Not DependencySorting.IsPKTable(dbInfo, tableName) Then
            result.Add(CreateDelStmnt(tableName, whereExpression))
            Return result
        End If

        ' Vorab alle Untergeordneten Delete-Where-Expression ermitteln
        Dim fkDelWhereExprs = GetFkTblDelWhereExpr(dbInfo, tableName, whereExpression)
        ' rekursiv abarbeiten...
        For Each fkDelWhereExpr In fkDelWhereExprs
            ' Child statements are appended before the parent's own DELETE, depth first, so
            ' running the list in order removes dependent rows before the rows they reference.
            result.AddRange(GetDelSqlStmnts(dbInfo,
                                            fkDelWhereExpr.FkTableName,
                                            fkDelWhereExpr.DelWhereExpr))
        Next
        ' nun noch die Elternelement
        result.Add(CreateDelStmnt(tableName, whereExpression))
        Return result
    End Function

    Private Function GetFkTblDelWhereExpr(dbInfo As DatabaseInfo,
                                          tableName As String,
                                          whereExpression As String) As List(Of FkTblDelWhereExpr)
        If dbInfo Is Nothing Then Throw New ArgumentNullException("dbInfo")
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        If String.IsNullOrWhiteSpace(whereExpression) Then Throw New ArgumentNullException("whereExpression")

        Dim result As New List(Of FkTblDelWhereExpr)
        Dim relList As ReadOnlyCollection(Of ForeignKey) = dbInfo.GetForeignKeysChild(tableName)
        ' Only reached for tables that passed IsPKTable, so an empty relation list is treated
        ' as an error rather than as nothing to delete.
        If relList.Count = 0 Then Throw New InvalidOperationException("Keine Relationen zu untergeordneten Tabellen gefunden.")
        Dim pkCols = GetPkCols(relList)
        If pkCols Is Nothing Then Throw New InvalidOperationException("Keine PK Spalten gefunden.")
        Dim fkTbls = GetFkTables(relList)
        If fkTbls Is Nothing Then Throw New InvalidOperationException("Keine Untergeordneten Tabellen gefunden.")

        ' die daten laden
        Using dbCommand As DbCommand = dbInfo.CreateDbCommand(60)
            If dbCommand Is Nothing Then Throw New InvalidOperationException("Command konnte nicht erstellt werden.")
            dbCommand.CommandType = CommandType.Text
            dbCommand.CommandText = GetSelStmnt(tableName, whereExpression, pkCols)

            ' Same pattern as in DeleteDataWithDependencies: the connection is closed only
            ' when it was closed on entry.
            Dim state As ConnectionState = dbInfo.Connection.State
            Try
                If Not state.HasFlag(ConnectionState.Open) Then dbInfo.Connection.Open()
                Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
                    ' One where-expression is produced per parent row and foreign key.
                    ' Example: 3 matching parent rows and 2 foreign keys give 6 entries, each
                    ' resolved recursively.
                    While dbDataReader.Read
                        For Each fk In (From itm In relList Select itm.FKTableName, itm.Name Distinct).ToList
                            Dim fkTbl = fk.FKTableName
                            ' The columns of one foreign key are combined into one expression
                            ' joined with AND, so a composite foreign key becomes a single
                            ' condition over all its columns; a second key from the same child
                            ' table gets its own expression.
                            Dim relListFkTbl = (From itm In relList Where String.Equals(itm.FKTableName, fkTbl, StringComparison.CurrentCultureIgnoreCase) AndAlso itm.Name = fk.Name).ToList
                            Dim dic As New Dictionary(Of ShemaColumn, Object)
                            For Each fkListFkTbl In relListFkTbl
                                ' pkCols fixes the column order of the SELECT built by
                                ' GetSelStmnt, so its index is also the reader ordinal.
                                ' Example: pkCols ["Id", "Code"] gives "SELECT [Id], [Code]
                                ' FROM ...", and a foreign key that references Code reads
                                ' ordinal 1.
                                Dim index = pkCols.IndexOf(fkListFkTbl.PKColumnName)
                                If index < 0 Then Throw New InvalidOperationException("PK Column index nicht gefunden.")
                                Dim val = dbDataReader.GetValue(index)
                                ' Dictionary.Add throws if the same child column appears twice
                                ' in one foreign key.
                                dic.Add(dbInfo.GetColumn(fkTbl, fkListFkTbl.FKColumnName), val)
                            Next
                            Dim delStmnt As String = CreateDelWhereExpression(dbInfo, dic)
                            result.Add(New FkTblDelWhereExpr(fkTbl, delStmnt))
                        Next
                    End While
                    dbDataReader.Close()
                End Using
            Finally
                If Not state.HasFlag(ConnectionState.Open) Then dbInfo.Connection.Close()
            End Try
        End Using
        Return result
    End Function
    ''' <summary>
    ''' Prüft ab es Daten gibt.
    ''' </summary>
    ''' <param name="dbInfo">DbInfo</param>
    ''' <param name="tableName">Der Name der Tabelle</param>
    ''' <param name="whereExpression">Der Where Ausdruck (ohne Where)</param>
    ''' <returns>true wenn es mindestens eine Row gibt, sonst false</returns>
    Private Function HasRows(dbInfo As DatabaseInfo, tableName As String, whereExpression As String) As Boolean
        If dbInfo Is Nothing Then Throw New ArgumentNullException("dbInfo")
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        If String.IsNullOrWhiteSpace(whereExpression) Then Throw New ArgumentNullException("whereExpression")

        Dim sb As New StringBuilder()
        sb.Append("SELECT COUNT(*) AS Cnt FROM ")
        sb.Append(String.Format("[{0}]", tableName))
        If Not String.IsNullOrWhiteSpace(whereExpression) Then
            sb.Append(" WHERE ")
            sb.Append(whereExpression)
        End If

        Dim cnt As Integer
        Using dbCommand As DbCommand = dbInfo.CreateDbCommand(60)
            If dbCommand Is Nothing Then Throw New InvalidOperationException("Command konnte nicht erstellt werden.")
            dbCommand.CommandType = CommandType.Text
            dbCommand.CommandText = sb.ToString
            Dim state As ConnectionState = dbInfo.Connection.State
            Try
                If Not state.HasFlag(ConnectionState.Open) Then dbInfo.Connection.Open()
                Dim val = dbCommand.ExecuteScalar
                ' A null or DBNull result leaves cnt at 0, which counts as no rows.
                If val IsNot Nothing AndAlso
               Not DBNull.Value.Equals(val) Then
                    cnt = CInt(val)
                End If
            Finally
                If Not state.HasFlag(ConnectionState.Open) Then dbInfo.Connection.Close()
            End Try
        End Using
        Return (cnt > 0)
    End Function
    ''' <summary>
    ''' Holt die Liste aller PK Spalten, auf die die untergeordneten Tabellen verweisen
    ''' </summary>
    ''' <param name="relList">Relations</param>
    ''' <returns>Eine Liste der Spaltennamen in der Form ["Spalte1", "Spalte2"], nothing wenn keine Relationen vorhanden.</returns>
    Private Function GetPkCols(relList As ReadOnlyCollection(Of ForeignKey)) As List(Of String)
        If relList Is Nothing Then Throw New ArgumentNullException("relList")
        If relList.Count = 0 Then Return Nothing
        ' Distinct selects each referenced PK column once, even when several foreign keys
        ' point at it.
        Return (From itm In relList Select itm.PKColumnName Distinct).ToList
    End Function
    ''' <summary>
    ''' Holt alle untergeordneten Tabellen.
    ''' </summary>
    ''' <param name="relList">Die Fremdschlüssel</param>
    ''' <returns>Eine Liste der Tabellennamen, nothing wenn keine Fremdschlüssel vorhanden.</returns>
    Private Function GetFkTables(relList As ReadOnlyCollection(Of ForeignKey)) As List(Of String)
        If relList Is Nothing Then Throw New ArgumentNullException("relList")
        If relList.Count = 0 Then Return Nothing
        ' Distinct yields each child table once; its relations are grouped again by table name
        ' in GetFkTblDelWhereExpr.
        Return (From itm In relList Select itm.FKTableName Distinct).ToList
    End Function
    ''' <summary>
    ''' Erstellt das SELECT-Statement für eine Tabelle, das nur die angegebenen PK Spalten holt.
    ''' </summary>
    ''' <param name="tableName">Die Tabelle</param>
    ''' <param name="whereExpression">Where Ausdruck ohne das WHERE</param>
    ''' <param name="pkCols">Die Spalten der PKs</param>
    ''' <returns>Das SELECT Sql Statement zum Ermitteln der abhängigen Daten</returns>
    Private Function GetSelStmnt(tableName As String,
                                 whereExpression As String,
                                 pkCols As List(Of String)) As String

        Dim pkColList As New StringBuilder()
        For Each pkCol In pkCols
            If pkColList.Length > 0 Then pkColList.Append(", ")
            pkColList.Append(String.Format("[{0}]", pkCol))
        Next

        Dim sb As New StringBuilder()
        sb.Append("SELECT ")
        sb.Append(pkColList.ToString)
        sb.Append(" FROM ")
        sb.Append(String.Format("[{0}]", tableName))
        If Not String.IsNullOrWhiteSpace(whereExpression) Then
            sb.Append(" WHERE ")
            sb.Append(whereExpression)
        End If

        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Erstellt den WHERE Ausdruck (ohne WHERE) für ein DELETE-Statement
    ''' </summary>
    ''' <param name="dbInfo">Die Datenbankinformation</param>
    ''' <param name="colVals">Liste der Spalten mit ihrem Wert</param>
    ''' <returns>Liefert den WHERE Ausdruck</returns>
    Private Function CreateDelWhereExpression(dbInfo As DatabaseInfo, colVals As Dictionary(Of ShemaColumn, Object)) As String
        If colVals Is Nothing Then Throw New ArgumentNullException("colvals")
        If colVals.Count = 0 Then Throw New ArgumentException("Es wurden keine Spalten und Werte für das WHERE Statment angegeben.", "colVals")

        Dim sb As New StringBuilder()
        For Each keyVal In colVals
            If sb.Length > 0 Then sb.Append(" AND ")
            sb.Append("(")
            sb.Append(String.Format("[{0}]", keyVal.Key.ColumnName))
            sb.Append(" = ")
            ' Values are written into the SQL as literals, formatted according to the provider
            ' type of the child column's DataType.
            sb.Append(SqlSringHelper.SqlGetValueString(keyVal.Value, dbInfo.GetProviderDotNetType(keyVal.Key.DataType)))
            sb.Append(")")
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Erstellt einen einfachen DELETE ... WHERE ... Ausdruck
    ''' </summary>
    ''' <param name="tableName">Der Name der Tabelle</param>
    ''' <param name="whereExpression">Die Where Exepression ohne das WHERE</param>
    ''' <returns>DELETE ... WHERE ... Ausdruck</returns>
    Private Function CreateDelStmnt(tableName As String, whereExpression As String) As String
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        Dim sb As New StringBuilder()
        ' T-SQL accepts DELETE without FROM, so "DELETE [Table] WHERE ..." is valid there.
        sb.Append("DELETE ")
        sb.Append(String.Format("[{0}]", tableName))
        If Not String.IsNullOrWhiteSpace(whereExpression) Then
            sb.Append(" WHERE ")
            sb.Append(whereExpression)
        End If
        Return sb.ToString()
    End Function
End Module
