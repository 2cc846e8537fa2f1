Imports System.Data.Common
Imports System.Text
Imports System.Text.RegularExpressions
Imports Ixtelix.Core
Imports Ixtelix.Data
Imports Ixtelix.Data.Info
Imports Ixtelix.Data.Core


''' <summary>
''' Creates or alters the database views defined for the report data connection. On servers without
''' a built-in TRIM, it also installs a replacement TRIM function and rewrites TRIM calls to use it.
''' </summary>
Friend Module ViewsExtensions

    <Runtime.CompilerServices.Extension>
    Public Sub CreateSqlViews(views As Views)
        If views Is Nothing Then
            Throw New ArgumentNullException(NameOf(views))
        End If

        If views.Count = 0 Then
            Return
        End If

        ' The replacement TRIM function is installed before any view, because the rewritten view
        ' statements call dbo.TRIM.
        If Not TrimFunctionPresent(views.Manager.RepDataDBInfo.DBAppVersion) Then
            Try
                ExecuteSql(views.Manager.RepDataDBInfo, RptSrvSqlStrings.CreateTrimFunction)
            Catch ex As Exception
                'Kein Schreiben möglich
            End Try
        End If

        ' Each view is handled on its own. Its True/False result is ignored here, so one failed
        ' view does not stop the rest.
        For Each view As View In views
            view.CreateUpdateSqlView()
        Next
    End Sub

    ''' <summary>Erzeugt oder ändert eine View in der Datenbank.</summary>
    ''' <param name="view">Die <see cref="View"/> die erzeugt oder verändert werden soll.</param>
    ''' <returns>True wenn erfolgreich erstellt; sonst False</returns>
    <Runtime.CompilerServices.Extension>
    Public Function CreateUpdateSqlView(view As View) As Boolean
        If view Is Nothing Then
            Throw New ArgumentNullException(NameOf(view))
        End If

        Dim dbInfo As DatabaseInfo = Nothing

        ' An invalid connection returns False without trying any SQL.
        If (Not view.Manager.RepDataDBInfo.ConnectionIsValid) Then
            Return False
        End If

        dbInfo = view.Manager.RepDataDBInfo

        Try
            ' An existing view is changed with ALTER and a missing one is created with CREATE, so
            ' running this again updates views instead of failing.
            If dbInfo.ExistsView(view.Name, True) Then
                Dim sqlString As String

                sqlString = CreateViewStatement(view, True)
                ExecuteSql(dbInfo, sqlString)
            Else
                Dim sqlString As String

                sqlString = CreateViewStatement(view, False)
                ExecuteSql(dbInfo, sqlString)
            End If
        Catch ex As Exception
            ' Any error, including one rethrown by ExecuteSql after rollback, becomes a False
            ' result.
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Runs each statement in its own transaction. On failure it rolls back and rethrows, so
    ''' callers see the original error.
    ''' </summary>
    Private Sub ExecuteSql(dbInfo As DatabaseInfo, sql As String)
        dbInfo.BeginTransaction()
        Try

            Using command As DbCommand = DbProviderExtensions.CreateDbCommand(dbInfo.Provider, dbInfo.Connection)
                command.Transaction = dbInfo.Transaction
                command.CommandType = CommandType.Text
                command.CommandText = sql
                command.ExecuteNonQuery()
            End Using
            dbInfo.CommitTransaction()
        Catch ex As Exception
            dbInfo.RollbackTransaction()
            Throw
        End Try
    End Sub

    Private Function CreateViewStatement(view As View, update As Boolean) As String
        If view Is Nothing Then
            Throw New ArgumentNullException(NameOf(view))
        End If

        Dim sqlBuilder As New StringBuilder
        If update Then
            sqlBuilder.Append("ALTER ")
        Else
            sqlBuilder.Append("CREATE ")
        End If
        sqlBuilder.Append("VIEW ")
        sqlBuilder.AppendLine(view.Name.AddBrackets("["c, "]"c))
        sqlBuilder.AppendLine("AS")
        sqlBuilder.Append(view.Statement)

        If Not TrimFunctionPresent(view.Manager.RepDataDBInfo.DBAppVersion) Then
            ' Prefixes TRIM calls with "dbo.". The lookbehind skips names such as LTRIM and
            ' already-qualified dbo.TRIM, and the lookahead allows spaces before "(". For example,
            ' "SELECT TRIM (a)" becomes "SELECT dbo.TRIM (a)".
            Dim statement As String = Regex.Replace(sqlBuilder.ToString, "(?<![\w.])TRIM(?=\s*\()", "dbo.TRIM")
            sqlBuilder.Clear()
            sqlBuilder.Append(statement)
        End If

        Return sqlBuilder.ToString
    End Function

    Private Function TrimFunctionPresent(serverProductVersion As String) As Boolean
        If String.IsNullOrEmpty(serverProductVersion) Then
            Return False
        End If
        Dim splitted As String() = serverProductVersion.Split(New String() {"."}, StringSplitOptions.None)
        If splitted.Length = 0 Then
            Return False
        Else
            ' Reads only the major version. "14.0.1000" gives 14, so the function counts as
            ' present, while "13.0" gives False. A non-numeric first part makes CInt throw.
            Return CInt(splitted(0)) >= 14
        End If

    End Function

End Module
