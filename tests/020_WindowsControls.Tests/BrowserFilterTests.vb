Imports System.Data.Odbc
Imports Ixtelix.Data.Core
Imports Ixtelix.Windows.Controls
Imports Xunit

''' <summary>
''' The browser's saved filters in the table [BrowserFilters], through DBFilterMigHelper as
''' BrowserControl uses it; MariaDB named by IXTELIX_TEST_ODBC (see .ci/db) stands in for SQL Server.
''' </summary>
Public Class BrowserFilterTests

    Private Const Obj As String = "Test.Customer"

    Private Shared Function NewHelper() As DBFilterMigHelper
        ' The database name is appended to the connection string taken from the environment, and
        ' the table is dropped so that each test starts with an empty table.
        Dim cs As String = Environment.GetEnvironmentVariable("IXTELIX_TEST_ODBC") & ";Database=ixtest"
        Using conn As New OdbcConnection(cs)
            conn.Open()
            Using cmd As New OdbcCommand("DROP TABLE IF EXISTS [BrowserFilters]", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim helper As New DBFilterMigHelper(ProviderName.Odbc, cs)
        ' CheckFiltersTable creates the filters table, since it was just dropped.
        helper.CheckFiltersTable()
        Return helper
    End Function

    Private Shared Function NewFilter(name As String, login As String) As BrowserFilter
        ' The apostrophe and umlaut in the search string and the "<;>" separator in the filter
        ' string must survive the round trip unchanged.
        Return New BrowserFilter With {.Key = Guid.NewGuid, .FilterName = name, .BrowserObject = Obj,
                                       .SearchString = "Mü'ller", .FilterString = "Name=abc<;>Amount(MIN)=5", .Userlogin = login}
    End Function

    <Fact>
    Public Sub FiltersAreStoredAndReadBackPerUserAndShared()
        Dim helper = NewHelper()
        ' A second check finds the table with its 9 columns and leaves it.
        helper.CheckFiltersTable()

        Dim own = NewFilter("Eigene", "anna")
        Assert.True(helper.Add(own))
        Assert.True(helper.Add(NewFilter("Für alle", "")))
        Assert.True(helper.Add(New BrowserFilter With {.Key = Guid.NewGuid, .FilterName = "Anderes", .BrowserObject = "Test.Order", .Userlogin = "anna"}))

        ' Single succeeds, so asking for this object and "anna" returns neither the shared filter
        ' nor the filter for the other object.
        Dim read = helper.GetBrowserFilters(Obj, "anna").Single()
        Assert.Equal(own.Key, read.Key)
        Assert.Equal("Eigene", read.FilterName)
        Assert.Equal("Mü'ller", read.SearchString)
        Assert.Equal("Name=abc<;>Amount(MIN)=5", read.FilterString)
        Assert.False(read.IsDefault)
        Assert.Equal("Eigene", read.DisplayName)

        ' The login "" returns only the shared filter, whose display name gains " (alle
        ' Benutzer)".
        Dim common = helper.GetBrowserFilters(Obj, "").Single()
        Assert.Equal("Für alle (alle Benutzer)", common.DisplayName)
        ' Nothing for both object and login returns every row.
        Assert.Equal(3, helper.GetBrowserFilters(Nothing, Nothing).Count)
    End Sub

    <Fact>
    Public Sub MarkingADefaultClearsTheUsersOtherDefaultAndDeleteRemoves()
        Dim helper = NewHelper()
        Dim first = NewFilter("Erster", "anna")
        Dim second = NewFilter("Zweiter", "anna")
        Dim common = NewFilter("Geteilt", "")
        helper.Add(first) : helper.Add(second) : helper.Add(common)

        ' Marking a second default for "anna" clears her first default, while the shared default
        ' stays. The expected defaults are therefore Geteilt and Zweiter.
        helper.Update(Obj, first.Key, True, "anna")
        Assert.True(helper.Update(Obj, common.Key, True, ""))
        helper.Update(Obj, second.Key, True, "anna")

        Dim defaults = helper.GetBrowserFilters(Obj, Nothing).Where(Function(f) f.IsDefault).Select(Function(f) f.FilterName).OrderBy(Function(n) n)
        Assert.Equal({"Geteilt", "Zweiter"}, defaults)

        ' Delete returns True only while the row exists; a deleted filter or an empty one gives
        ' False.
        Assert.True(helper.DeleteFilter(second))
        Assert.False(helper.DeleteFilter(second))
        Assert.False(helper.DeleteFilter(New BrowserFilter))
        Assert.Equal({"Erster"}, helper.GetBrowserFilters(Obj, "anna").Select(Function(f) f.FilterName))
    End Sub

    <Fact>
    Public Sub HelperNeedsProviderAndConnectionString()
        ' ProviderName.None raises an ArgumentException, and a blank connection string raises an
        ' ArgumentNullException.
        Assert.Throws(Of ArgumentException)(Function() New DBFilterMigHelper(ProviderName.None, "DSN=x"))
        Assert.Throws(Of ArgumentNullException)(Function() New DBFilterMigHelper(ProviderName.Odbc, " "))
    End Sub

End Class
