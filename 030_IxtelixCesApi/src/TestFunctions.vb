' Runs ODBC checks against a database reached through a connection string. ConnectionTest only
' opens and closes a connection. Each private helper opens a fresh connection from the stored
' profile's string and runs one statement: creating, filling, emptying or dropping a Test table.
' Every helper disposes its command and connection in Finally and rethrows any ODBC failure to its
' caller.
Imports System.Data.Odbc

Public NotInheritable Class TestFunctions

    ''' <summary>
    ''' These fields are reassigned on each helper call, and the helper disposes them before it
    ''' returns, so no connection stays open between calls.
    ''' </summary>
    Private conn As OdbcConnection = Nothing
    Private cmd As OdbcCommand = Nothing

    Private _profil As CesProfile

    Private Sub New()
    End Sub

    Private Sub CreateTable()
        conn = New OdbcConnection(_profil.ConnectionString)

        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If

        Dim sql As String
        sql = "CREATE TABLE Test (TestID INTEGER, TestName VARCHAR(50))"

        cmd = New OdbcCommand(sql, conn)

        ' Any exception from the statement reaches the caller; the command and connection
        ' are disposed either way.
        Try
            cmd.ExecuteNonQuery()
        Catch ex As OdbcException
            Throw
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Sub

    Private Sub InsertRow()
        conn = New OdbcConnection(_profil.ConnectionString)

        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If

        Dim sql As String
        sql = "INSERT INTO Test (TestID, TestName) VALUES (1, 'IXTELIX')"

        cmd = New OdbcCommand(sql, conn)

        Try
            cmd.ExecuteNonQuery()
        Catch ex As OdbcException
            Throw
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Sub

    Private Sub DeleteRow()
        conn = New OdbcConnection(_profil.ConnectionString)

        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If

        Dim sql As String
        sql = "DELETE FROM Test WHERE TestID = 1"

        cmd = New OdbcCommand(sql, conn)

        Try
            ' Removes only the row with TestID 1, the one InsertRow adds. If that row is missing,
            ' no rows are affected and no error is raised.
            cmd.ExecuteNonQuery()
        Catch ex As OdbcException
            Throw
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Sub

    Private Sub DeleteTable()
        conn = New OdbcConnection(_profil.ConnectionString)

        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If

        Dim sql As String
        ' Dropping the table lets a later CREATE TABLE for Test be run again.
        sql = "DROP TABLE Test "

        cmd = New OdbcCommand(sql, conn)

        Try
            cmd.ExecuteNonQuery()
        Catch ex As OdbcException
            Throw
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Opens and immediately closes the connection. A failure writes its message to the
    ''' console and is rethrown to the caller.
    ''' </summary>
    Public Sub ConnectionTest(ByVal connectionString As String)
        ' This local shadows the conn field, and Using disposes it even when the exception is
        ' rethrown below.
        Using conn = New OdbcConnection(connectionString)
            Try
                conn.Open()
                conn.Close()
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Throw
            End Try
        End Using
    End Sub

End Class
