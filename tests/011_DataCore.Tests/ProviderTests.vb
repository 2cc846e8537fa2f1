Imports System.Data.Common
Imports System.Data.Odbc
Imports Ixtelix.Data.Core
Imports Xunit

''' <summary>
''' These tests need no database: they only build provider objects or fail before connecting.
''' </summary>
Public Class ProviderTests
    <Fact>
    Public Sub ProviderObjectsAreCreated()
        ' The connection is only created here, not opened, so "DSN=none" is enough.
        Dim cn = ProviderName.SqlOdbc.CreateDbConnection("DSN=none")
        ' A connection from the SqlOdbc member is accepted by the Odbc member's CreateDbCommand,
        ' which sets both the connection and the timeout on the command.
        Dim cmd = ProviderName.Odbc.CreateDbCommand(cn, 45)
        Assert.Same(cn, cmd.Connection)
        Assert.Equal(45, cmd.CommandTimeout)
        Dim adap = ProviderName.Odbc.CreateDbDataAdapter()
        Assert.IsType(Of OdbcDataAdapter)(adap)
        ' The command builder is tied to the adapter it was created for.
        Assert.Same(adap, ProviderName.Odbc.CreateDbCommandBuilder(adap).DataAdapter)
        Assert.IsType(Of OdbcParameter)(ProviderName.Odbc.CreateDbParameter())
        Assert.IsType(Of System.Data.SqlClient.SqlConnection)(ProviderName.SqlClient.CreateDbConnection("Server=x"))
        ' ProviderName.None has no factory and gives Nothing instead of throwing.
        Assert.Null(ProviderName.None.CreateDbConnection("DSN=none"))
        ' A blank connection string also gives Nothing.
        Assert.Null(ProviderName.Odbc.CreateDbConnection(" "))
        ' A negative timeout is rejected with ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() ProviderName.Odbc.CreateDbCommand(cn, -1))
    End Sub

    <Fact>
    Public Sub TestConnectionReportsTheFailure()
        Dim ex As Exception = Nothing
        ' TestConnection returns False instead of throwing and hands back the cause through ex, a
        ' ByRef argument.
        Assert.False(ProviderName.Odbc.TestConnection("DSN=does_not_exist_ix", ex))
        Assert.IsType(Of OdbcException)(ex)
        ' Each failure kind gives its own exception type: OdbcException from the driver,
        ' ArgumentException for None, ArgumentNullException for an empty string.
        Assert.False(ProviderName.None.TestConnection("DSN=x", ex))
        Assert.IsType(Of ArgumentException)(ex)
        Assert.False(ProviderName.Odbc.TestConnection("", ex))
        Assert.IsType(Of ArgumentNullException)(ex)
        Assert.Contains("Factory", ProviderName.Odbc.ProbeProvider())
    End Sub
End Class

''' <summary>
''' Runs against the MariaDB database named by IXTELIX_TEST_ODBC (see .ci/db).
''' </summary>
Public Class OdbcDatabaseTests
    ''' <summary>
    ''' Reads the test database connection string from IXTELIX_TEST_ODBC.
    ''' </summary>
    Private ReadOnly connStr As String = Environment.GetEnvironmentVariable("IXTELIX_TEST_ODBC")

    <Fact>
    Public Sub TestConnectionSucceeds()
        ' ex starts as a non-null value so the test proves that success resets it to Nothing.
        Dim ex As Exception = New Exception("old")
        Assert.True(ProviderName.Odbc.TestConnection(connStr, ex))
        Assert.Null(ex)
    End Sub

    <Fact>
    Public Sub ExecuteInOwnTransactionAndRead()
        Using cn = ProviderName.Odbc.CreateDbConnection(connStr)
            ' Passing Nothing as the transaction makes the helper run the statement in its own
            ' transaction.
            DbProviderExtensions.ExecuteNonQuery(ProviderName.Odbc, "DROP TABLE IF EXISTS [dc_test]", cn, Nothing)
            DbProviderExtensions.ExecuteNonQuery(ProviderName.Odbc, "CREATE TABLE [dc_test] ([Id] INT, [Name] VARCHAR(20))", cn, Nothing)
            Dim p1 = ProviderName.Odbc.CreateDbParameter() : p1.Value = 1
            Dim p2 = ProviderName.Odbc.CreateDbParameter() : p2.Value = DBNull.Value
            ' The return value is the number of affected rows, 1 for a single insert. DBNull.Value
            ' stores NULL in Name.
            Assert.Equal(1, DbProviderExtensions.ExecuteNonQuery(ProviderName.Odbc, "INSERT INTO [dc_test] ([Id], [Name]) VALUES (?, ?)", cn, Nothing, 30, {p1, p2}))
            ' The helper opens the connection itself and closes it again when done.
            Assert.Equal(ConnectionState.Closed, cn.State)
            ' A failing statement still throws, and the connection is closed afterwards.
            Assert.ThrowsAny(Of Exception)(Function() DbProviderExtensions.ExecuteNonQuery(ProviderName.Odbc, "INSERT INTO [no_table] VALUES (1)", cn, Nothing))
            Assert.Equal(ConnectionState.Closed, cn.State)
            Assert.Equal(1, CInt(DbProviderExtensions.ExecuteScalar(ProviderName.Odbc, "SELECT COUNT(*) FROM [dc_test]", cn, Nothing)))

            Using reader = DbProviderExtensions.ExecuteReader(ProviderName.Odbc, "SELECT [Id], [Name] FROM [dc_test]", cn, Nothing)
                Assert.True(reader.Read())
                Assert.Equal(1, DbProviderExtensions.GetSqlInt32(reader, 0))
                ' GetSqlString reads a NULL column as an empty string.
                Assert.Equal("", DbProviderExtensions.GetSqlString(reader, 1))
                ' Reading the INT column as a string is rejected with InvalidOperationException.
                Assert.Throws(Of InvalidOperationException)(Function() DbProviderExtensions.GetSqlString(reader, 0))
            End Using
        End Using
    End Sub
End Class
