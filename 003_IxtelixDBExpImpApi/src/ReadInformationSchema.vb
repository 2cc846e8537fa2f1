' Runs schema queries and maintenance statements against the connection held by the
' SingletonPattern instance or against a given DatabaseInfo. DisableForeignKeys and
' EnableForeignKeys work as a pair and share disabledRelationships, so Disable must run before
' Enable in the same process. For Pervasive SQL, relations are dropped, and their definitions
' saved, rather than disabled; Enable reloads those definitions and recreates the relations.
' SetIdentityInsertOn and SetIdentityInsertOff act only on tables that have an identity column and
' should bracket inserts of explicit key values.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Ixtelix.Core.Logging
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info

''' <summary>
''' Reads meta informations of a database.
''' </summary>
Friend Module ReadInformationSchema

    ''' <summary>
    ''' Filled by DisableForeignKeys with constraints that were already disabled. EnableForeignKeys
    ''' reads it and leaves those constraints disabled. The list is Nothing until DisableForeignKeys
    ''' runs.
    ''' </summary>
    Private disabledRelationships As List(Of String)

    Private ReadOnly Property DBConn As SingletonPattern
        Get
            Return SingletonPattern.GetInstance
        End Get
    End Property

    Public Function GetVersionDatabase() As String
        ' Uses the SQL Server SERVERPROPERTY function. The result rows are joined, then line feeds
        ' and tabs are stripped.
        Dim sql As String = "Select SERVERPROPERTY('productversion')"
        Dim value As String = Utils.ConvertListToString(DBConn.ConvertColumnQueryToList(sql), "")
        value = value.Replace(vbLf, "")
        value = value.Replace(vbTab, "")
        Return value
    End Function

    ''' <summary>
    ''' Deactivate all foreign keys
    ''' </summary>
    Public Function DisableForeignKeys(dbInfo As DatabaseInfo, tableInfos As TableInfoCollection) As Boolean
        If dbInfo Is Nothing Then Throw New ArgumentNullException("dbInfo")
        If tableInfos Is Nothing Then Throw New ArgumentNullException("tableInfos")

        If dbInfo.DBAppType = DBAppType.PervasiveSql Then
            ' Pervasive keys are dropped rather than disabled, so their definitions are saved
            ' first so that they can be recreated later.
            If dbInfo.ForeignKeys.Count > 0 Then
                dbInfo.SaveForeignKeys()
            End If
        End If

        ' Never changed, so the function always returns True; a failing statement shows up as an
        ' exception from ExecuteNonQuery.
        Dim completeResult As Boolean = True
        Using cmd As DbCommand = dbInfo.CreateDbCommand(60)
            cmd.CommandType = CommandType.Text
            Dim fks As ReadOnlyCollection(Of ForeignKey) = dbInfo.GetForeignKeys(tableInfos.ToTblNameArray)
            Dim fk_name As String = ""
            disabledRelationships = New List(Of String)
            For Each fk As ForeignKey In fks
                ' Consecutive entries with the same key name are handled once; only adjacent
                ' duplicates are skipped.
                If fk_name <> fk.Name Then
                    fk_name = fk.Name

                    Dim stmt As String = ""

                    If dbInfo.DBAppType = DBAppType.PervasiveSql Then
                        stmt = fk.SqlDropRelation(dbInfo.DBAppType)
                    ElseIf fk.IsDisabled = True Then
                        disabledRelationships.Add(fk.Name)
                    Else
                        ' NOCHECK CONSTRAINT stops SQL Server from enforcing the key while data is
                        ' imported.
                        stmt = String.Format("ALTER TABLE [{0}] NOCHECK CONSTRAINT {1};", fk.FKTableName, fk.Name)
                    End If

                    If String.IsNullOrWhiteSpace(stmt) = False Then
                        cmd.CommandText = stmt
                        Dim rowsAffected As Integer = cmd.ExecuteNonQuery()
                        ' The key is flagged as disabled only when ExecuteNonQuery reports a
                        ' non-zero count. Enable's check for non-Pervasive keys reads that flag.
                        If rowsAffected <> 0 Then
                            fk.IsDisabled = True
                        End If
                    End If
                End If
            Next
        End Using
        Return completeResult
    End Function

    ''' <summary>
    ''' Activate all foreign keys
    ''' </summary>
    Public Function EnableForeignKeys(dbInfo As DatabaseInfo, tableInfos As TableInfoCollection) As Boolean
        If dbInfo Is Nothing Then Throw New ArgumentNullException("dbInfo")
        If tableInfos Is Nothing Then Throw New ArgumentNullException("tableInfos")

        If dbInfo.DBAppType = DBAppType.PervasiveSql Then
            ' Reloads the saved definitions when this DatabaseInfo holds none in memory.
            If dbInfo.ForeignKeys.Count = 0 Then
                dbInfo.LoadForeignKeys()
            End If
        End If

        Dim completeResult As Boolean = True
        Using cmd As DbCommand = dbInfo.CreateDbCommand(90)
            cmd.CommandType = CommandType.Text
            Dim relations As ShemaRelations = dbInfo.GetRelations(tableInfos.ToTblNameArray())

            For Each r As ShemaRelation In relations
                Log.Debug("Relation: " & r.Name)
                ' Runs the relation's check statement only for relations whose referencing table
                ' is not among the imported tables.
                If tableInfos.Exists(r.FKTableName) = False Then
                    Dim check As String = r.SqlCheckForeignKey
                    If String.IsNullOrWhiteSpace(check) = False Then
                        Log.Debug("CheckForeignKey Statement: ")
                        Log.Debug(check)
                        cmd.CommandText = check
                        Dim rowsAffected As Integer = cmd.ExecuteNonQuery()
                        Log.Debug("rowsAffected: " & rowsAffected.ToString())
                    End If
                End If
            Next

            ' Keys are read again after the check statements. The same adjacent-name skip as in
            ' DisableForeignKeys applies.
            Dim fks As ReadOnlyCollection(Of ForeignKey) = dbInfo.GetForeignKeys(tableInfos.ToTblNameArray)
            Dim fk_name As String = ""
            For Each fk As ForeignKey In fks
                If fk_name <> fk.Name Then
                    fk_name = fk.Name

                    Dim stmt As String = ""
                    If dbInfo.DBAppType = DBAppType.PervasiveSql Then
                        stmt = fk.SqlCreateRelation(dbInfo, False)
                    ElseIf fk.IsDisabled = True And disabledRelationships.Contains(fk.Name) = False Then
                        stmt = String.Format("ALTER TABLE [{0}] WITH NOCHECK CHECK CONSTRAINT {1};", fk.FKTableName, fk.Name)
                    End If

                    If String.IsNullOrWhiteSpace(stmt) = False Then
                        cmd.CommandText = stmt
                        cmd.ExecuteNonQuery()
                    End If
                End If
            Next
        End Using
        Return completeResult
    End Function

    ''' <summary>
    ''' Runs the full version with the DatabaseInfo held by the singleton.
    ''' </summary>
    <Obsolete("Temporary helper function for refactoring")>
    Public Function DisableForeignKeys(tableInfos As TableInfoCollection) As Boolean
        Return DisableForeignKeys(DBConn.DBInfo, tableInfos)
    End Function

    <Obsolete("Temporary helper function for refactoring")>
    Public Function EnableForeignKeys(tableInfos As TableInfoCollection) As Boolean
        Return EnableForeignKeys(DBConn.DBInfo, tableInfos)
    End Function

    Public Sub SetIdentityInsertOn(tableName As String)
        Try
            ' Tables without an identity column are skipped. Any failure is rethrown as
            ' InvalidOperationException, with the original exception kept as the inner one.
            If ExistsIdentity(tableName) Then
                Dim sqlSetIdentityOn As String = String.Format("SET IDENTITY_INSERT {0} ON", DBInfoConstants.GetQuotedString(tableName))
                DBConn.CreateCommand(sqlSetIdentityOn).ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw New InvalidOperationException("Error - SetIdentityInsertOn: " & ex.Message, ex)
        End Try
    End Sub

    Public Sub SetIdentityInsertOff(tableName As String)
        Try
            If ExistsIdentity(tableName) Then
                Dim sqlSetIdentityOff As String = String.Format("SET IDENTITY_INSERT {0} OFF", DBInfoConstants.GetQuotedString(tableName))
                DBConn.CreateCommand(sqlSetIdentityOff).ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw New InvalidOperationException("Error - SetIdentityInsertOff: " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Check the table exists in the database.
    ''' </summary>
    Public Function ExistTable(tableName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        Return DBConn.DBInfo.ExistsTable(tableName)
    End Function

    Public Function ColumnIsNullable(tableName As String, columnName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        If String.IsNullOrWhiteSpace(columnName) Then Throw New ArgumentNullException("columnName")
        Dim col As ShemaColumn = DBConn.DBInfo.GetColumn(tableName, columnName)
        ' A column that does not exist is reported as not nullable.
        If col Is Nothing Then
            Return False
        End If
        Return col.IsNullable
    End Function

    ''' <summary>
    ''' Check the column exists in the database.
    ''' </summary>
    Public Function ExistsColumn(tableName As String, columnName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        If String.IsNullOrWhiteSpace(columnName) Then Throw New ArgumentNullException("columnName")
        Return DBConn.DBInfo.ExistsColumn(tableName, columnName)
    End Function

    ''' <summary>
    ''' Check the table has a primary key constraint.
    ''' </summary>
    Public Function ExistPrimaryKey(tableName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        Return DBConn.DBInfo.ExistsPrimaryKey(tableName)
    End Function

    Public Function GetPrimaryKey(tableName As String) As String()
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        Dim pks As ReadOnlyCollection(Of PrimaryKey) = DBConn.DBInfo.GetPrimaryKeys(tableName)
        Return pks.ToPkColArray
    End Function

    ''' <summary>
    ''' Get the number of rows of a table.
    ''' </summary>
    Public Function GetCountRowsOfTableInfo(table As TableInfo) As Integer
        Dim query As String = "SELECT COUNT(*) FROM " & Utils.GetClausule(table)
        Dim listValues As List(Of String) = DBConn.ConvertColumnQueryToList(query)
        Dim value As String = Utils.ConvertListToString(listValues, "")
        ' The result rows are joined and converted with CInt, so an empty or non-numeric result
        ' throws.
        Return CInt(value)
    End Function

    ''' <summary>
    ''' Get the list of tables of a DB.
    ''' </summary>
    Public Function GetListTablesOfDatabase() As TableInfoCollection
        Dim list As New TableInfoCollection
        For Each tableName In DBConn.DBInfo.Tables
            ' Each table name becomes a TableInfo with only its name set.
            list.Add(New TableInfo(tableName))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Get the number of tables of a DB.
    ''' </summary>
    Public Function GetCountTablesOfDatabase() As Integer
        Return DBConn.DBInfo.Tables.Count
    End Function

    ''' <summary>
    ''' Execute a query for read a value of a table.
    ''' </summary>
    Public Function GetValueQuery(query As String) As String
        Dim listValues As List(Of String) = DBConn.ConvertColumnQueryToList(query)
        Return Utils.ConvertListToString(listValues, "")
    End Function

    ''' <summary>
    ''' Check if the table has identity column
    ''' </summary>
    Public Function ExistsIdentity(tableName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        Return DBConn.DBInfo.HasIdentityColumn(tableName)
    End Function

    Public Function GetTableColumns(tableName As String) As ReadOnlyCollection(Of ShemaColumn)
        Return DBConn.DBInfo.GetColumns(tableName)
    End Function

    Public Function DeleteDataFromTable(dbInfo As DatabaseInfo, tableInfo As TableInfo, flavour As FlavourType, log As Ixtelix.Core.Logging.SimpleLogger) As Integer
        If tableInfo Is Nothing Then Throw New ArgumentNullException("tableInfo")
        ' Uses a 600-second timeout; dbInfo is used without a null check.
        Using cmd As DbCommand = dbInfo.CreateDbCommand(600)
            cmd.CommandType = CommandType.Text
            Dim sSql As String
            Dim rowsAffected As Integer
            If String.IsNullOrWhiteSpace(tableInfo.Where) Then
                ' Closing brackets in the table name are doubled so the name stays inside the
                ' brackets. Where, by contrast, is inserted as raw SQL.
                sSql = String.Format("DELETE FROM [{0}];", tableInfo.TableName.Replace("]", "]]"))
                cmd.CommandText = sSql
                rowsAffected = cmd.ExecuteNonQuery()
                log.DebugFormat("{0} Zeilen aus der Tabelle ""{1}"" gelöscht", rowsAffected, tableInfo.TableName)
                Return rowsAffected
            Else
                If flavour = FlavourType.ReportServer Then
                    ' The report-server flavour, when a where clause is present, deletes through
                    ' the dependency helper inside the current transaction. It returns 1 whatever
                    ' number of rows was removed.
                    Ixtelix.Data.Info.DelDataWithDependencies.DeleteDataWithDependencies(dbInfo, tableInfo.TableName, tableInfo.Where, dbInfo.Transaction, log, False)
                    Return 1
                Else
                    sSql = String.Format("DELETE FROM [{0}] WHERE {1};", tableInfo.TableName.Replace("]", "]]"), tableInfo.Where)
                    cmd.CommandText = sSql
                    rowsAffected = cmd.ExecuteNonQuery()
                    log.DebugFormat("{0} Zeilen aus der Tabelle ""{1}"" gelöscht", rowsAffected, tableInfo.TableName)
                End If
                Return rowsAffected
            End If
        End Using
    End Function

    ''' <summary>
    ''' Get the number of rows of many tables.
    ''' </summary>
    Public Function GetCountRowOfMultipleTables(list As TableInfoCollection) As Integer
        Dim totalCount As Integer
        ' Runs one COUNT query per table and adds up the results.
        For Each tbl In list
            totalCount += GetCountRowsOfTableInfo(tbl)
        Next
        Return totalCount
    End Function

End Module
