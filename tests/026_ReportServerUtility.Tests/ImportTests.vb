Imports System.Data.Odbc
Imports System.IO
Imports Ixtelix.Data.Core
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.ReportServer.Utility
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Imports a report definition (the XML file the Crystal stand-in reads) into a catalogue report,
''' on MariaDB (server of IXTELIX_TEST_ODBC, see .ci/db) in a database of its own.
''' </summary>
Public Class ImportTests

    ''' <summary>
    ''' The shared initializer runs once, when the class is first used, so every test in the class
    ''' shares the recreated database.
    ''' </summary>
    Private Shared ReadOnly ConnStr As String = NewDatabase("ixtest_rptutil")

    ''' <summary>
    ''' NewDatabase drops and recreates the database, registers the DSN for the current user and
    ''' returns the base connection string with the database appended. For example, "DSN=x" becomes
    ''' "DSN=x;Database=ixtest_rptutil".
    ''' </summary>
    Private Shared Function NewDatabase(name As String) As String
        Dim baseConnStr = Environment.GetEnvironmentVariable("IXTELIX_TEST_ODBC")
        ' The name is concatenated into the statements, so it must be a plain identifier.
        Using conn As New OdbcConnection(baseConnStr), cmd As New OdbcCommand("DROP DATABASE IF EXISTS " & name, conn)
            conn.Open()
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE DATABASE " & name
            cmd.ExecuteNonQuery()
        End Using
        ' The report is pointed at the ODBC data source as Windows lists it for the user.
        Dim dsn = New OdbcConnectionStringBuilder(baseConnStr).Dsn
        ' In the user's ODBC.INI, the value under "ODBC Data Sources" names the driver for the
        ' DSN. The DSN's own key gets Database, so reports using the DSN reach the new database.
        Registry.CurrentUser.CreateSubKey("SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources").SetValue(dsn, "MariaDB Unicode")
        Registry.CurrentUser.CreateSubKey("SOFTWARE\ODBC\ODBC.INI\" & dsn).SetValue("Database", name)
        Return baseConnStr & ";Database=" & name
    End Function

    Private Shared Function NewReport() As Report
        ' This shared flag is set before the manager is created.
        ReportServerManager.DoNotStoreInRegistry = True
        Dim mgr As New ReportServerManager() With {.AppId = 1, .CurrentUser = "tester"}
        ' SetConnection must succeed before the report data connection and the tree are used.
        Assert.True(mgr.SetConnection(ProviderName.Odbc, ConnStr, ReportServerManager.GetDBMigOptions(True)))
        mgr.RepDataProviderName = ProviderName.Odbc
        mgr.RepDataConnectionString = ConnStr
        Assert.Equal(2, mgr.Nodes.Count)
        ' The folder is saved before a report is added under it. The report is returned unsaved.
        Dim folder = mgr.UserGroup.ReportTrees.AddNew()
        folder.DisplayName = "Import"
        folder.Save(False)
        Return folder.Reports.AddNew()
    End Function

    Private Shared Function WriteDefinition(body As String) As String
        ' A GUID in the file name keeps the definitions of repeated imports apart; the files are
        ' left in the temp folder.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "Umsatz_" & Guid.NewGuid().ToString("N") & ".rpt")
        ' The title attribute becomes the report's DisplayName, as the first import test asserts.
        File.WriteAllText(path, "<Report title=""Umsatzliste"">" & body & "</Report>")
        Return path
    End Function

    <Fact>
    Public Sub TablesFormulasAndParametersAreImported()
        Dim report = NewReport()
        ' The definition holds two tables, two top-level formulas (only one with the fl_t_
        ' prefix), three parameters (two with the fl_p_ prefix) and one formula in a subreport.
        Dim path = WriteDefinition(
            "<Table location=""tblKunden"" /><Table location=""tblBelege"" />" &
            "<Formula name=""fl_t_Titel"" text=""  &quot;Umsatz &quot;&quot;2024&quot;&quot;&quot; "" /><Formula name=""Summe"" text=""1+1"" />" &
            "<Parameter name=""fl_p_Jahr"" prompt=""Jahr"" optional=""true"" valueKind=""NumberParameter"" />" &
            "<Parameter name=""Intern"" prompt=""x"" optional=""false"" valueKind=""StringParameter"" />" &
            "<Parameter name=""fl_p_Datum"" prompt=""Stichtag"" optional=""false"" valueKind=""DateParameter"" />" &
            "<Subreport><Formula name=""fl_t_Fuss"" text=""&quot;Ende&quot;"" /></Subreport>")

        report.ImportReport(path)

        Assert.Equal("Umsatzliste", report.DisplayName)
        Assert.Equal(IO.Path.GetFileName(path), report.ReportFileName)
        ' The table names are sorted because the test does not rely on import order.
        Assert.Equal({"tblBelege", "tblKunden"}, report.Tables.Select(Function(t) t.TableName).OrderBy(Function(n) n).ToArray())
        ' Only fl_t_ formulas become text variables, so "Summe" is absent. The text '  "Umsatz
        ' ""2024""" ' loses its blanks and outer quotes, and its doubled quotes are halved, giving
        ' Umsatz "2024". The subreport formula is numbered after the main one, 2 after 1.
        Assert.Equal({"fl_t_Titel:Umsatz ""2024"":1", "fl_t_Fuss:Ende:2"},
                     report.TextVars.OrderBy(Function(t) t.VarSort).Select(Function(t) t.VarName & ":" & t.DisplayText & ":" & t.VarSort).ToArray())
        ' Only fl_p_ parameters are imported, and ParMandatory is the inverse of optional.
        ' Stichtag, third in the file, gets ParSort 2 because the skipped "Intern" is not counted.
        Assert.Equal({"fl_p_Jahr:Jahr:False:0:1", "fl_p_Datum:Stichtag:True:3:2"},
                     report.Parameters.OrderBy(Function(p) p.ParSort).Select(Function(p) String.Join(":", p.ParName, p.DisplayName, p.ParMandatory, p.ParCrType, p.ParSort)).ToArray())
    End Sub

    <Fact>
    Public Sub ReimportDropsWhatTheDefinitionLostAndKeepsEditedNames()
        Dim report = NewReport()
        report.ImportReport(WriteDefinition(
            "<Formula name=""fl_t_A"" text=""&quot;a&quot;"" /><Formula name=""fl_t_B"" text=""&quot;b&quot;"" />" &
            "<Parameter name=""fl_p_A"" prompt=""A"" optional=""false"" valueKind=""StringParameter"" />" &
            "<Parameter name=""fl_p_B"" prompt=""B"" optional=""false"" valueKind=""StringParameter"" />"))
        ' The description edited here must survive the reimport.
        report.Parameters.Find("fl_p_B").DisplayName = "Bereich"
        SaveImport(report)

        ' The second definition drops fl_t_A and fl_p_A and changes the B texts.
        report.ImportReport(WriteDefinition(
            "<Formula name=""fl_t_B"" text=""&quot;b2&quot;"" />" &
            "<Parameter name=""fl_p_B"" prompt=""B neu"" optional=""false"" valueKind=""StringParameter"" />"))
        SaveImport(report)

        ' The database rows show that fl_t_A was deleted, fl_t_B took the new text b2 and was
        ' renumbered from 2 to 1.
        Assert.Equal({"fl_t_B:b2:1"}, Rows("SELECT [VarName], [DisplayText], [VarSort] FROM [tblASTextVars] WHERE [ReportKey] = ?", report.Key))
        ' ParDescD keeps the edited "Bereich" rather than the new prompt "B neu".
        Assert.Equal({"fl_p_B:Bereich:1"}, Rows("SELECT [ParName], [ParDescD], [ParSort] FROM [tblASParameters] WHERE [ReportKey] = ?", report.Key))
    End Sub

    ''' <summary>
    ''' The rows the statement reads from the database, each as its values joined by ":".
    ''' </summary>
    Private Shared Function Rows(sql As String, key As Guid) As String()
        ' Rows binds the key as text to the statement's single positional "?". A DBNull value
        ' joins as an empty string.
        Dim result As New List(Of String)
        Using conn As New OdbcConnection(ConnStr), cmd As New OdbcCommand(sql, conn)
            cmd.Parameters.AddWithValue("p", key.ToString())
            conn.Open()
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    result.Add(String.Join(":", Enumerable.Range(0, rdr.FieldCount).Select(Function(i) rdr.GetValue(i).ToString())))
                End While
            End Using
        End Using
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' The report is saved before its text variables and parameters.
    ''' </summary>
    Private Shared Sub SaveImport(report As Report)
        Assert.True(report.Save(False))
        Assert.True(report.TextVars.Save(False))
        Assert.True(report.Parameters.Save(False))
    End Sub

End Class
