Imports System.Data.Odbc
Imports System.Text
Imports Ixtelix.Data.Core
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Runs against the MariaDB database named by IXTELIX_TEST_ODBC (see .ci/db).
''' </summary>
Public Class DataTests

    ''' <summary>
    ''' If IXTELIX_TEST_ODBC is not set, this is Nothing and every test that opens a connection
    ''' fails.
    ''' </summary>
    Private Shared ReadOnly ConnStr As String = Environment.GetEnvironmentVariable("IXTELIX_TEST_ODBC")

    Private Shared Sub Exec(sql As String, ParamArray values As Object())
        Using conn As New OdbcConnection(ConnStr), cmd As New OdbcCommand(sql, conn)
            For Each v In values
                ' ODBC binds "?" placeholders by position and ignores parameter names. Adding
                ' every value under the same name "p" therefore still fills the placeholders in
                ' order.
                cmd.Parameters.AddWithValue("p", v)
            Next
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function DbNames() As String()
        Dim result As New List(Of String)
        ' The rows are ordered by Id, so each assertion compares names in insertion order.
        Using conn As New OdbcConnection(ConnStr), cmd As New OdbcCommand("SELECT [Name] FROM [t001_articles] ORDER BY [Id]", conn)
            conn.Open()
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    result.Add(rdr.GetString(0))
                End While
            End Using
        End Using
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' A fresh table with the given names, and a manager whose data set reads it anew.
    ''' </summary>
    Private Shared Function NewManager(ParamArray names As String()) As ArticleManager
        ' Dropping and recreating the table also restarts AUTO_INCREMENT at 1. The assertions on
        ' Ids 4 and 5 below depend on that.
        Exec("DROP TABLE IF EXISTS [t001_articles]")
        Exec("CREATE TABLE [t001_articles] ([Id] INT AUTO_INCREMENT PRIMARY KEY, [Name] VARCHAR(20) NOT NULL, [Price] DOUBLE NULL)")
        For Each n In names
            Exec("INSERT INTO [t001_articles] ([Name], [Price]) VALUES (?, 1.5)", n)
        Next
        ' SetConnection works on the singleton, so every test repoints the same data set.
        ' ClearAllDataTables(True) then makes it read the new table rather than keep rows loaded
        ' by an earlier test.
        Assert.True(TestDataSet.Instance.SetConnection(ProviderName.Odbc, ConnStr, Nothing))
        Dim mgr As New ArticleManager()
        mgr.ClearAllDataTables(True)
        Return mgr
    End Function

    <Fact>
    Public Sub ListLoadsAddsEditsDeletesAndSavesBack()
        ' The inserts give Apfel Id 1, Birne Id 2 and Kirsche Id 3.
        Dim mgr = NewManager("Apfel", "Birne", "Kirsche")
        Dim list = mgr.Articles
        Assert.Equal({"Apfel", "Birne", "Kirsche"}, list.Select(Function(a) a.Name).ToArray())
        Assert.Equal(1.5, list(0).Price)
        Assert.False(list.HasChanges)

        list(0).Name = "Apfelmus"
        ' The removed row is Birne, Id 2. Its deletion is only sent to the database by Save.
        list.Remove(list(1))
        ' A refresh before the save does not bring the removed row back (026 ImportReport).
        list.Refresh()
        Assert.Equal({"Apfelmus", "Kirsche"}, list.Select(Function(a) a.Name).ToArray())
        Dim added = list.AddNew()
        added.Name = "Dattel"
        Assert.True(list.HasChanges)
        Assert.True(mgr.HasChanges)

        Assert.True(list.Save())
        Assert.False(list.HasChanges)
        Assert.False(mgr.HasChanges)
        ' The identity given by the database is read back into the new row.
        Assert.Equal(4, added.Id)
        Assert.Equal({"Apfelmus", "Kirsche", "Dattel"}, DbNames())

        ' Id 3 is Kirsche, changed behind the list's back. Requery reloads it from the database,
        ' which Refresh above did not do.
        Exec("UPDATE [t001_articles] SET [Name] = 'Extern' WHERE [Id] = 3")
        list.Requery()
        Assert.Equal({"Apfelmus", "Extern", "Dattel"}, list.Select(Function(a) a.Name).ToArray())

        ' A row not yet loaded is fetched with a WHERE on its value.
        Exec("INSERT INTO [t001_articles] ([Name]) VALUES ('Feige')")
        ' Feige gets the next AUTO_INCREMENT value, 5, and FindItem loads it even though the list
        ' never held it.
        Assert.Equal(5, list.FindItem("Name", "Feige").Id)
    End Sub

    <Fact>
    Public Sub CancelRestoresTheLoadedValues()
        Dim list = NewManager("Apfel", "Birne").Articles
        list(0).Name = "Anders"
        ' Cancel works per row. Cancelling row 1 leaves the edit on row 0 in place.
        list(1).Cancel()
        Assert.Equal("Anders", list(0).Name)
        list(0).Cancel()
        Assert.Equal("Apfel", list(0).Name)
        Assert.False(list(0).HasChanges)

        list(1).Name = "Anders"
        list.Remove(list(0))
        list.AddNew().Name = "Neu"
        ' A list-level Cancel undoes the edit, the removal and the addition together. The
        ' following Save then has nothing to store and still returns True.
        list.Cancel()
        Assert.Equal({"Apfel", "Birne"}, list.Select(Function(a) a.Name).ToArray())
        Assert.False(list.HasChanges)
        Assert.True(list.Save())
        Assert.Equal({"Apfel", "Birne"}, DbNames())
    End Sub

    <Fact>
    Public Sub BeforeSavingCancelsAndAfterSavingFollowsTheSave()
        Dim list = NewManager("Apfel").Articles
        Dim events As New List(Of String)
        Dim cancel As Boolean = True
        AddHandler list.BeforeSaving, Sub(s, e)
                                          events.Add("before")
                                          ' The lambda reads the local variable cancel each time
                                          ' it runs. The first save is therefore cancelled and the
                                          ' second one is not.
                                          e.Cancel = cancel
                                      End Sub
        AddHandler list.AfterSaving, Sub(s, e) events.Add("after:" & e.HasItemAddedOrRemoved.ToString())

        list(0).Name = "Birne"
        ' A cancelled save returns False, writes nothing and keeps the pending changes.
        Assert.False(list.Save())
        Assert.Equal({"Apfel"}, DbNames())
        Assert.True(list.HasChanges)

        cancel = False
        list.AddNew().Name = "Kirsche"
        Assert.True(list.Save())
        ' The cancelled save raised only "before". The second save raised "before" and then
        ' "after", with True because a row was added.
        Assert.Equal({"before", "before", "after:True"}, events.ToArray())
        Assert.Equal({"Birne", "Kirsche"}, DbNames())

        ' A store that fails keeps the changes for the next save.
        list(0).Name = "Dattel"
        ' FailStore is Shared. The Finally block clears it even if the assertion fails, so later
        ' saves in this or other tests are not forced to fail.
        TestDataSet.FailStore = True
        Try
            Assert.False(list.Save())
        Finally
            TestDataSet.FailStore = False
        End Try
        Assert.True(list.HasChanges)
        Assert.True(list.Save())
        Assert.Equal({"Dattel", "Kirsche"}, DbNames())
    End Sub

    <Fact>
    Public Sub SavingOrCancellingAListDoesTheSameToItsRowsRelatedLists()
        Dim list = NewManager("Apfel", "Birne").Articles
        ' Apfel's related list covers the whole table. Item 1 is Birne, Id 2, and saving the
        ' parent list stores that rename too.
        list(0).Related(1).Name = "Kirsche"
        Assert.True(list.Save())
        Assert.Equal({"Apfel", "Kirsche"}, DbNames())

        ' Saving refreshed the list, so its first item is a new one.
        Dim related = list(0).Related
        related(0).Name = "Quitte"
        list.Cancel()
        ' Cancelling the parent list also reverted the related list that was fetched after the
        ' save.
        Assert.Equal("Apfel", related(0).Name)
    End Sub

    <Fact>
    Public Sub InvalidValuesAreReported()
        Dim list = NewManager("Apfel").Articles
        list(0).Name = ""
        ' The empty name is accepted into the row. The error comes from Article.Validating.
        Assert.True(list.HasErrors)
        Assert.Equal("Name fehlt.", list.GetRelErrorMsgs().CreateErrorText())
        ' The schema limits Name to 20 characters.
        Assert.Throws(Of ArgumentException)(Sub() list(0).Name = New String("x"c, 21))
    End Sub

    <Fact>
    Public Sub WhereClauseIsSplitIntoFieldsAndValues()
        ' The WHERE clause is found after a line break, and the extracted text stops before ORDER
        ' BY.
        Dim where = SqlWhereAnalyzer.SqlGetWhereStatement("SELECT * FROM [T]" & vbCrLf & "WHERE [Id] >= 5 AND Name LIKE 'a%' ORDER BY [Id]")
        Assert.Equal("[Id] >= 5 AND Name LIKE 'a%'", where)
        Dim fields = SqlWhereAnalyzer.ParseWhereStatement(where)
        ' Field names lose their square brackets, while values keep their quotes, as in 'a%'.
        Assert.Equal({"Id", "Name"}, fields.Select(Function(f) f.FieldName).ToArray())
        Assert.Equal({"5", "'a%'"}, fields.Select(Function(f) f.Value).ToArray())
    End Sub

    <Fact>
    Public Sub MigrationCreatesTheSchemaAndAppliesLaterVersions()
        ' Dropping the version table makes the migration start from an empty database.
        ' DBShemaVersion is spelled here as the code spells it.
        Exec("DROP TABLE IF EXISTS [DBShemaVersion]")
        Exec("DROP TABLE IF EXISTS [t001_migrated]")
        Dim dbdf = "<DBDefinition>" &
                   "<Version Nr=""1"" AllTables=""true""><Sql>CREATE TABLE [t001_migrated] ([Id] INT NOT NULL PRIMARY KEY)</Sql></Version>" &
                   "<Version Nr=""2""><Sql>ALTER TABLE [t001_migrated] ADD [Name] VARCHAR(20) NULL</Sql></Version>" &
                   "</DBDefinition>"
        Dim options As New DBMigrationOptions With {.DBShemaFileData = Encoding.UTF8.GetBytes(dbdf), .Silent = True}

        Assert.True(DBMigration.CheckAndMigrateDB(ProviderName.Odbc.ToString(), ConnStr, options))
        ' Both versions were applied, so the reported number is the last one in the file.
        Assert.Equal(2, options.ShemaVersionNr)
        ' This insert only succeeds if version 2 added the Name column.
        Exec("INSERT INTO [t001_migrated] ([Id], [Name]) VALUES (1, 'x')")

        ' A database on the file's last version is left as it is.
        Dim again As New DBMigrationOptions With {.DBShemaFileData = options.DBShemaFileData}
        ' Version 2 is not applied again. If it were, its ALTER would fail because the Name column
        ' already exists.
        Assert.True(DBMigration.CheckAndMigrateDB(ProviderName.Odbc.ToString(), ConnStr, again))
        Assert.Equal(2, again.ShemaVersionNr)
    End Sub

    <Fact>
    Public Sub OdbcDataSourcesAreListedFromTheRegistry()
        ' Under Mono the registry is file-backed (~/.mono/registry); unixODBC's own odbc.ini is not read.
        Const dsn As String = "ixtest_registry"
        ' These keys follow the Windows layout for user DSNs: one value per name under "ODBC Data
        ' Sources", plus one subkey per DSN that holds its attributes.
        Using key = Registry.CurrentUser.CreateSubKey("SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources")
            key.SetValue(dsn, "MariaDB Unicode")
        End Using
        Using key = Registry.CurrentUser.CreateSubKey("SOFTWARE\ODBC\ODBC.INI\" & dsn)
            key.SetValue("Database", "ixtest")
        End Using
        Try
            Assert.Contains(dsn, OdbcDataSources.GetOdbcDsnList())
            ' The lookup is done in upper case, so a match does not depend on case.
            Assert.True(OdbcDataSources.ExistOdbcDataSource(dsn.ToUpperInvariant()))
            Assert.Equal("ixtest", OdbcDataSources.ReadAttribute(dsn, "Database"))
            Assert.Throws(Of InvalidOperationException)(Function() OdbcDataSources.ReadAttribute("ixtest_missing", "Database"))
        Finally
            Using key = Registry.CurrentUser.OpenSubKey("SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources", True)
                ' Passing False means no exception is thrown if the value was never written, so
                ' cleanup still runs when setup failed part of the way.
                key.DeleteValue(dsn, False)
            End Using
            Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\ODBC\ODBC.INI\" & dsn, False)
        End Try
    End Sub

End Class
