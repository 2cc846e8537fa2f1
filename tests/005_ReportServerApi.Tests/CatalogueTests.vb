Imports System.Data.Odbc
Imports System.IO
Imports Ixtelix.Data.Core
Imports Ixtelix.ReportServer.Api
Imports Xunit

''' <summary>
''' The report catalogue on MariaDB (server of IXTELIX_TEST_ODBC, see .ci/db), in a database of its
''' own made anew for each run: the first connection creates the tblAS* tables from
''' CrReportServerDBShema.dbdf. Every test empties its tenant (AppId) first.
''' </summary>
Public Class CatalogueTests

    ''' <summary>
    ''' Shared initializer, so the database is dropped and created once per test run, on first use
    ''' of the class, before any test reads ConnStr.
    ''' </summary>
    Friend Shared ReadOnly ConnStr As String = NewDatabase("ixtest_rptsrv")
    ''' <summary>
    ''' Tenant id written into every AppId column. NewManager deletes only this tenant's rows, so
    ''' other tenants in the same tables are left alone.
    ''' </summary>
    Private Const TestAppId As Integer = 4711

    ''' <summary>
    ''' Returns the base ODBC string with the new database appended. The base connection makes the
    ''' drop and create, so it need not name a database itself.
    ''' </summary>
    Friend Shared Function NewDatabase(name As String) As String
        Dim baseConnStr = Environment.GetEnvironmentVariable("IXTELIX_TEST_ODBC")
        ' The database name is concatenated into the statement because DDL identifiers cannot be
        ' passed as ODBC parameters. Dropping first lets a name left by an earlier run be reused.
        Using conn As New OdbcConnection(baseConnStr), cmd As New OdbcCommand("DROP DATABASE IF EXISTS " & name, conn)
            conn.Open()
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE DATABASE " & name
            cmd.ExecuteNonQuery()
        End Using
        ' Later connections use this string, so every table the manager creates lands in the fresh
        ' database.
        Return baseConnStr & ";Database=" & name
    End Function

    ''' <summary>
    ''' Runs one statement with no result. ODBC binds parameters by position to each "?" mark, so
    ''' the name "p" is ignored and values must be in the same order as the marks.
    ''' </summary>
    Friend Shared Sub Exec(sql As String, ParamArray values As Object())
        Using conn As New OdbcConnection(ConnStr), cmd As New OdbcCommand(sql, conn)
            For Each v In values
                cmd.Parameters.AddWithValue("p", v)
            Next
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Same binding rule as Exec. Returns the first column of the first row, which the tests
    ''' convert with CInt or CStr.
    ''' </summary>
    Friend Shared Function Scalar(sql As String, ParamArray values As Object()) As Object
        Using conn As New OdbcConnection(ConnStr), cmd As New OdbcCommand(sql, conn)
            For Each v In values
                cmd.Parameters.AddWithValue("p", v)
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' A manager on an emptied tenant, connected the way 025 does it (no registry).
    ''' </summary>
    Friend Shared Function NewManager(Optional seed As Action = Nothing) As ReportServerManager
        ' Set before the manager is built, so neither this connection nor any later one is stored
        ' in the registry.
        ReportServerManager.DoNotStoreInRegistry = True
        Dim mgr As New ReportServerManager() With {.AppId = TestAppId, .CurrentUser = "tester"}
        ' The first SetConnection on the new database creates the tblAS* tables. The deletes below
        ' therefore have to follow it.
        Assert.True(mgr.SetConnection(ProviderName.Odbc, ConnStr, ReportServerManager.GetDBMigOptions(True)))
        For Each tbl In {"tblASReportTree", "tblASReports", "tblASParameterTypes", "tblASParameters", "tblASParameterDetails", "tblASParamDetSelection",
                         "tblASReportSorts", "tblASTables", "tblASTextVars", "tblASFavorites", "tblASViews", "tblASCustReportSettings"}
            ' Clears only this tenant's rows. Each test then starts from an empty catalogue even
            ' though the database lives for the whole run.
            Exec("DELETE FROM [" & tbl & "] WHERE [AppId] = ?", TestAppId)
        Next
        ' Seed rows are written after the clean-up so they survive it. ReloadAllData then makes
        ' the manager read them.
        If seed IsNot Nothing Then seed()
        mgr.ReloadAllData()
        ' The tree is read first, as the UI does; it creates the two root groups.
        Assert.Equal(2, mgr.Nodes.Count)
        Return mgr
    End Function

    <Fact>
    Public Sub CatalogueLoadsFromTheDatabase()
        ' Keys are fresh GUIDs, stored as strings, which link the folder, report and parameter
        ' rows inserted below.
        Dim folderKey As Guid = Guid.NewGuid(), reportKey As Guid = Guid.NewGuid(), typeKey As Guid = Guid.NewGuid()
        Dim mgr = NewManager(
            Sub()
                ' ParentNodeKey is the user root group's key, so this folder is expected under
                ' UserGroup.
                Exec("INSERT INTO [tblASReportTree] ([Key], [AppId], [NodeSecurity], [ParentNodeKey], [NodeType], [NodeNbr], [NodeLevel], [NodeFather], [NodeRoot], [NodeSortNbr], [NodeDescD]) VALUES (?, ?, 2, ?, 1, 3, 1, 2, 2, 2, 'Verkauf')",
                     folderKey.ToString(), TestAppId, ReportServerManager.RootGrpUserGuid.ToString())
                Exec("INSERT INTO [tblASReports] ([Key], [AppId], [ReportNameD], [ReportFileName], [ReportTreeKey], [SortNbr]) VALUES (?, ?, 'Umsatz', 'Umsatz.rpt', ?, 1)",
                     reportKey.ToString(), TestAppId, folderKey.ToString())
                Exec("INSERT INTO [tblASParameterTypes] ([Key], [AppId], [ParType], [AppVarName], [NameD], [AppType], [DefaultValue]) VALUES (?, ?, 1, '@CompanyNr', 'Mandant', 0, '7')",
                     typeKey.ToString(), TestAppId)
                ' Joins the report to the parameter type by key. The report's parameter can then
                ' expose the type's AppVarName.
                Exec("INSERT INTO [tblASParameters] ([Key], [AppId], [ReportKey], [ParName], [ParameterTypeKey], [ParSort]) VALUES (?, ?, ?, 'fl_p_Company', ?, 1)",
                     Guid.NewGuid().ToString(), TestAppId, reportKey.ToString(), typeKey.ToString())
                Exec("INSERT INTO [tblASReportSorts] ([Key], [AppId], [ReportKey], [SortDescD], [FieldName]) VALUES (?, ?, ?, 'nach Datum', 'Datum')",
                     Guid.NewGuid().ToString(), TestAppId, reportKey.ToString())
                Exec("INSERT INTO [tblASFavorites] ([Key], [AppId], [ReportKey], [ReportName], [UserLogin]) VALUES (?, ?, ?, 'Umsatz', 'tester')",
                     Guid.NewGuid().ToString(), TestAppId, reportKey.ToString())
            End Sub)

        ' The two root groups are created beside the stored folder, the user group listed first.
        Assert.Equal({"Benutzer Reports", "Standard Reports"}, mgr.Nodes.Select(Function(n) n.DisplayName).ToArray())
        ' Single() also checks that the user group holds exactly the stored folder and nothing
        ' else.
        Dim folder = DirectCast(mgr.UserGroup.Nodes.Single(), ReportTree)
        Assert.Equal("Verkauf", folder.DisplayName)
        Dim report = DirectCast(folder.Nodes.Single(), Report)
        Assert.Equal("Umsatz", report.DisplayName)
        ' A name column set directly is shown at once.
        report.ReportNameD = "Umsatz neu"
        Assert.Equal("Umsatz neu", report.DisplayName)
        folder.NodeDescD = "Verkauf neu"
        Assert.Equal("Verkauf neu", folder.DisplayName)
        Assert.True(report.IsFavorite)
        Assert.True(report.HasParameterDefinition)
        Assert.Equal("fl_p_Company", report.Parameters.Single().ParName)
        Assert.Equal("@CompanyNr", report.Parameters.Single().ParameterType.AppVarName)
        Assert.Equal("Datum", report.ReportSorts.Single().FieldName)
        ' The variable takes the parameter type's DefaultValue '7', stored as text.
        Assert.Equal("7", mgr.Variables("@CompanyNr"))
        ' The root groups are written to the table as NodeNbr 1 and 2, once each, next to the
        ' seeded folder.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM [tblASReportTree] WHERE [AppId] = ? AND [NodeNbr] IN (1, 2)", TestAppId)))
    End Sub

    <Fact>
    Public Sub FoldersAndReportsAreCreatedRenamedMovedAndDeleted()
        Dim mgr = NewManager()
        Dim folderA = mgr.UserGroup.ReportTrees.AddNew()
        folderA.DisplayName = "Ordner A"
        Assert.True(folderA.Save(False))
        Dim folderB = mgr.UserGroup.ReportTrees.AddNew()
        folderB.DisplayName = "Ordner B"
        Assert.True(folderB.Save(False))
        Dim report = folderA.Reports.AddNew()
        report.DisplayName = "Liste"
        report.ReportFileName = "Liste.rpt"
        Assert.True(report.Save(False))
        ' A new report is saved under the folder it was added to, linked by the folder's key.
        Assert.Equal(folderA.Key.ToString(), CStr(Scalar("SELECT [ReportTreeKey] FROM [tblASReports] WHERE [ReportNameD] = 'Liste' AND [AppId] = ?", TestAppId)))

        report.DisplayName = "Liste neu"
        folderA.DisplayName = "Ordner A2"
        ' Moving a report only means changing its folder key and saving the report.
        report.ReportTreeKey = folderB.Key
        Assert.True(report.Save(False))
        Assert.True(folderA.Save(False))
        Assert.Equal(folderB.Key.ToString(), CStr(Scalar("SELECT [ReportTreeKey] FROM [tblASReports] WHERE [ReportNameD] = 'Liste neu' AND [AppId] = ?", TestAppId)))
        Assert.Equal("Ordner A2", CStr(Scalar("SELECT [NodeDescD] FROM [tblASReportTree] WHERE [Key] = ?", folderA.Key.ToString())))

        ' A new manager reads the saved tree back.
        mgr.ReloadAllData()
        Dim loadedB = mgr.UserGroup.ReportTrees.Single(Function(t) t.DisplayName = "Ordner B")
        Assert.Equal("Liste neu", loadedB.Reports.Single().DisplayName)

        Dim loadedReport = loadedB.Reports.Single()
        ' Delete alone is not enough. The row leaves the table only on the following Save.
        Assert.True(loadedReport.Delete())
        Assert.True(loadedReport.Save(False))
        Dim loadedA = mgr.UserGroup.ReportTrees.Single(Function(t) t.DisplayName = "Ordner A2")
        Assert.True(loadedA.Delete())
        Assert.True(loadedA.Save(False))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM [tblASReports] WHERE [AppId] = ?", TestAppId)))
        ' Three tree rows remain: the two root groups and "Ordner B".
        Assert.Equal(3, CInt(Scalar("SELECT COUNT(*) FROM [tblASReportTree] WHERE [AppId] = ?", TestAppId)))
    End Sub

    <Fact>
    Public Sub SearchFindsReportsByTextAndSkipsHiddenOnes()
        Dim mgr = NewManager()
        Dim folder = mgr.UserGroup.ReportTrees.AddNew()
        folder.DisplayName = "Ordner"
        folder.Save(False)
        For Each name In {"Umsatz Kunden", "Offene Posten", "Umsatz intern"}
            Dim rpt = folder.Reports.AddNew()
            rpt.DisplayName = name
            rpt.IsHidden = name.EndsWith("intern")
            rpt.Save(False)
        Next
        ' Resets the tree so the search starts over the reports just saved.
        mgr.ResetNodes()

        mgr.SearchText = "umsatz"
        Assert.Equal("Umsatz Kunden", mgr.FindNext().DisplayName)
        ' Outside admin mode the hidden "Umsatz intern" is skipped. The next call therefore
        ' returns "Umsatz Kunden" again instead of null.
        Assert.Equal("Umsatz Kunden", mgr.FindNext().DisplayName)
        mgr.AdminMode = True
        mgr.SearchText = "UMSATZ"
        ' In admin mode the hidden report is found as well. The upper-case search text shows
        ' matching ignores case.
        Assert.Equal({"Umsatz Kunden", "Umsatz intern"}, {mgr.FindNext().DisplayName, mgr.FindNext().DisplayName})
        mgr.SearchText = "Bilanz"
        ' With no match FindNext returns Nothing.
        Assert.Null(mgr.FindNext())
    End Sub

    <Fact>
    Public Sub FavouritesAreAddedAndRemovedForTheCurrentUser()
        Dim mgr = NewManager()
        Dim folder = mgr.UserGroup.ReportTrees.AddNew()
        folder.DisplayName = "Ordner"
        folder.Save(False)
        Dim report = folder.Reports.AddNew()
        report.DisplayName = "Lager"
        report.Save(False)

        Assert.False(report.HasParameterDefinition)
        Assert.Equal("Zu Favoriten hinzufügen", report.FavoriteText)
        report.AddToFavorite()
        Assert.True(report.IsFavorite)
        Assert.Equal("Aus Favoriten entfernen", report.FavoriteText)
        Assert.Equal("tester", CStr(Scalar("SELECT [UserLogin] FROM [tblASFavorites] WHERE [ReportKey] = ?", report.Key.ToString())))
        ' Adding a report twice keeps a single favourite row for it.
        report.AddToFavorite()
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM [tblASFavorites] WHERE [ReportKey] = ?", report.Key.ToString())))

        report.RemoveFromFavorite()
        Assert.False(report.IsFavorite)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM [tblASFavorites] WHERE [ReportKey] = ?", report.Key.ToString())))
    End Sub

    <Fact>
    Public Sub ButtonMovedToTheLastPlaceEndsLast()
        Dim mgr = NewManager()
        Dim folder = mgr.UserGroup.ReportTrees.AddNew()
        folder.DisplayName = "Ordner"
        folder.Save(False)
        For Each name In {"R1", "R2", "R3"}
            Dim rpt = folder.Reports.AddNew()
            rpt.DisplayName = name
            rpt.Save(False)
        Next
        mgr.ReloadAllData()
        ' Ordered by SortNbr, so the array follows the order the reports were created in.
        Dim r = mgr.Reports.OrderBy(Function(x) x.SortNbr).ToArray()
        For Each rpt In r
            rpt.WindowId = "W1"
        Next
        ' Joining a window puts each report last without disturbing the others.
        Assert.Equal({1, 2, 3}, r.Select(Function(x) x.BtnNr).ToArray())
        ' Moving R1 to place 3 shifts R2 and R3 up one place each, giving 3, 1, 2.
        r(0).BtnNr = 3
        Assert.Equal({3, 1, 2}, r.Select(Function(x) x.BtnNr).ToArray())
    End Sub

    <Fact>
    Public Sub DisplaySqlDoesNotStartWithAPlus()
        Dim mgr = NewManager()
        mgr.RepDataProviderName = ProviderName.Odbc
        mgr.RepDataConnectionString = ConnStr
        Dim det = mgr.ParameterDetails.AddNew()
        det.DetTable = "tblASReports"
        det.Dispfield2 = "RepCode"
        det.DetSelectionVal = "Key"
        ' Only the start of the generated statement is checked: it must begin with the SELECT and
        ' ISNULL, not with a joining operator.
        Assert.StartsWith("SELECT ISNULL(", ParameterDetailExtensions.CreateSqlStmntForTableCbo(det, False))
    End Sub

    <Fact>
    Public Sub DateVariablesAreRefreshedFromToday()
        ' Only the date variables are recomputed. @CompanyNr is not a date and must keep its 7.
        Dim vars As New Variables() From {{"@BegQtr", Nothing}, {"@EndLastMonth", Nothing}, {"@BeginActualWeek", Nothing}, {"@EndTrim", Nothing}, {"@CompanyNr", 7}}
        vars.RefreshVariables()

        Dim today = Date.Today
        ' For May: (5-1)\3 = 1, 1*3+1 = 4, so the quarter starts on 1 April.
        Assert.Equal(New Date(today.Year, ((today.Month - 1) \ 3) * 3 + 1, 1), vars("@BegQtr"))
        ' For May: 1 May minus one day gives 30 April.
        Assert.Equal(New Date(today.Year, today.Month, 1).AddDays(-1), vars("@EndLastMonth"))
        Assert.Equal(DayOfWeek.Monday, CDate(vars("@BeginActualWeek")).DayOfWeek)
        ' For May: (5-1)\4 = 1, 1*4+1 = 5, 1 May plus four months is 1 September, minus one day
        ' gives 31 August.
        Assert.Equal(New Date(today.Year, ((today.Month - 1) \ 4) * 4 + 1, 1).AddMonths(4).AddDays(-1), vars("@EndTrim"))
        Assert.Equal(7, vars("@CompanyNr"))
        ' Update reports an unknown variable name by returning False.
        Assert.False(vars.Update("@Unknown", 1))
    End Sub

    <Fact>
    Public Sub SourceCodeOfTheVariablesIsWritten()
        Dim mgr = NewManager(
            Sub()
                Exec("INSERT INTO [tblASParameterTypes] ([Key], [AppId], [ParType], [AppVarName], [NameD]) VALUES (?, ?, 1, '@CompanyNr', 'Mandant')", Guid.NewGuid().ToString(), TestAppId)
                Exec("INSERT INTO [tblASParameterTypes] ([Key], [AppId], [ParType], [AppVarName], [NameD]) VALUES (?, ?, 4, '@Freitext', 'Text')", Guid.NewGuid().ToString(), TestAppId)
            End Sub)
        ' A new directory per run, so output from an earlier run cannot satisfy the checks.
        Dim dir = Path.Combine(Path.GetTempPath(), "rptvars_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)

        ' Writes VariableExtensions.vb into the directory. The two seeded types differ only in
        ' ParType, 1 and 4.
        Assert.True(SourceCodeGeneration.GenerateSourceCode(mgr.ParameterTypes, "RptVariables", dir))

        Dim text = File.ReadAllText(Path.Combine(dir, "VariableExtensions.vb"))
        Assert.Contains("Enum RptVariables", text)
        Assert.Contains("CompanyNr", text)
        ' The type with ParType 4 must not appear in the generated enum, while the ParType 1 type
        ' must.
        Assert.DoesNotContain("Freitext", text)
        Assert.Contains("Function GetRptVariableName(ByVal variable As RptVariables) As String", text)
    End Sub

End Class
