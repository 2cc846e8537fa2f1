Imports System.Data
Imports System.Data.Odbc
Imports Ixtelix.DataAdapter
Imports Xunit

''' <summary>
''' Runs against the MariaDB database named by IXTELIX_TEST_ODBC (see .ci/db).
''' </summary>
Public Class OdbcAdapterTests

    ''' <summary>
    ''' The same statement serves loading and StoreTable.
    ''' </summary>
    Private Const SelectSql As String = "SELECT [Id], [Name] FROM [t027_items]"

    ''' <summary>
    ''' OpenFreshTable returns the connection closed; each ExecuteNonQuery opens and closes it
    ''' again.
    ''' </summary>
    Private Shared Function OpenFreshTable() As OdbcConnection
        Dim conn As New OdbcConnection(Environment.GetEnvironmentVariable("IXTELIX_TEST_ODBC"))
        OdbcAdapter.ExecuteNonQuery("DROP TABLE IF EXISTS [t027_items]", conn, Nothing)
        OdbcAdapter.ExecuteNonQuery("CREATE TABLE [t027_items] ([Id] INT AUTO_INCREMENT PRIMARY KEY, [Name] VARCHAR(50))", conn, Nothing)
        Return conn
    End Function

    <Fact>
    Public Sub ExecuteAndLoadRunSqlWithParameters()
        Using conn = OpenFreshTable()
            ' ODBC binds "?" by position, so the name "p1" does not match anything in the
            ' statement.
            Dim n = OdbcAdapter.ExecuteNonQuery("INSERT INTO [t027_items] ([Name]) VALUES (?)", conn, Nothing,
                                               parameters:={New OdbcParameter("p1", "Alpha")})
            Assert.Equal(1, n)
            Assert.Equal(1, CInt(OdbcAdapter.ExecuteScalar("SELECT COUNT(*) FROM [t027_items] WHERE [Name] = ?", conn, Nothing,
                                                           parameters:={New OdbcParameter("p1", "Alpha")})))
            ' Passing Nothing as the table gives a new table; AddWithKey also brings the primary
            ' key.
            Dim dt = OdbcAdapter.LoadFromTable(Nothing, SelectSql, conn, Nothing, MissingSchemaAction.AddWithKey, True)
            Assert.Equal("Alpha", dt.Rows(0)("Name"))
            ' The connection was passed closed and is closed again.
            Assert.Equal(ConnectionState.Closed, conn.State)
            ' A connection the caller opened stays open after a statement test.
            conn.Open()
            Assert.True(OdbcAdapter.TestSQLStatement(SelectSql, conn))
            Assert.Equal(ConnectionState.Open, conn.State)
        End Using
    End Sub

    <Fact>
    Public Sub StoreTableWritesChangesAndReadsBackIdentity()
        Using conn = OpenFreshTable()
            ' The ids 1 and 2 go to "Alt" and "Weg".
            OdbcAdapter.ExecuteNonQuery("INSERT INTO [t027_items] ([Name]) VALUES ('Alt'), ('Weg')", conn, Nothing)
            ' The database's next id (10) differs from the table's own next value (3), so the
            ' assertion below sees the id read back with SELECT @@IDENTITY.
            OdbcAdapter.ExecuteNonQuery("ALTER TABLE [t027_items] AUTO_INCREMENT = 10", conn, Nothing)
            Dim dt = OdbcAdapter.LoadFromTable(Nothing, SelectSql, conn, Nothing, MissingSchemaAction.AddWithKey, True)
            ' The "Source" extended properties name the database table and each column; they are
            ' set before StoreTable is given the table.
            dt.ExtendedProperties("Source") = "t027_items"
            For Each col As DataColumn In dt.Columns
                col.ExtendedProperties("Source") = col.ColumnName
            Next

            ' The rows hold one update, one delete and one insert whose Id is left for the
            ' database to assign.
            dt.Rows(0)("Name") = "Neu"
            dt.Rows(1).Delete()
            Dim added = dt.Rows.Add(Nothing, "Dazu")
            ' StoreTable gets the select statement, a conflict option and source index 0; it
            ' returns True when the changes are stored.
            Assert.True(OdbcAdapter.StoreTable(dt, SelectSql, ConflictOption.CompareAllSearchableValues, conn, Nothing, 0))
            Assert.Equal(10, CInt(added("Id")))

            Dim reloaded = OdbcAdapter.LoadFromTable(Nothing, SelectSql & " ORDER BY [Id]", conn, Nothing, MissingSchemaAction.AddWithKey, True)
            ' Ordered by Id, "Neu" keeps id 1 and "Dazu" has 10, while "Weg" is gone.
            Assert.Equal({"Neu", "Dazu"}, reloaded.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Name"))).ToArray())
        End Using
    End Sub
End Class
