Imports System.Data.Odbc
Imports System.IO
Imports System.Windows.Forms
Imports Ixtelix.Ces.Api
Imports Ixtelix.Security
Imports Xunit

''' <summary>
''' Runs against the MariaDB database named by IXTELIX_TEST_ODBC (see .ci/db): the Users table there, a Ces file with
''' a Security profile named after its ODBC data source, and the Ces path in the registry.
''' </summary>
Public Class SecurityTests
    Implements IDisposable

    Private Shared ReadOnly ConnStr As String = Environment.GetEnvironmentVariable("IXTELIX_TEST_ODBC")
    ''' <summary>
    ''' Each test gets its own directory, because xUnit builds a new class instance, and so runs
    ''' this constructor and Dispose, for every test.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "security_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _dsn As String

    ''' <summary>
    ''' ODBC text commands bind "?" markers by position, so every parameter can share the name "p"
    ''' and only the order of values matters.
    ''' </summary>
    Private Shared Sub Exec(sql As String, ParamArray values As Object())
        Using conn As New OdbcConnection(ConnStr), cmd As New OdbcCommand(sql, conn)
            For Each v In values
                cmd.Parameters.AddWithValue("p", v)
            Next
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub New()
        ' Dropping and recreating the table leaves only alice at Id 1 before each test, so later
        ' Ids and lookups are predictable.
        Exec("DROP TABLE IF EXISTS [Users]")
        Exec("CREATE TABLE [Users] ([Id] INT AUTO_INCREMENT PRIMARY KEY, [UserName] VARCHAR(50), [Password] VARCHAR(255), [Name] VARCHAR(100), " &
             "[Description] VARCHAR(255), [LogOnType] INT, [LastLogOn] DATETIME(6), [LogOnCount] INT)")
        ' The password is stored through the same Encode that the security library reads back. The
        ' test at the end of UsersAddsAUserAndSavesIt decodes it the same way.
        Exec("INSERT INTO [Users] ([Id], [UserName], [Password], [Name], [LogOnType], [LogOnCount]) VALUES (1, 'alice', ?, 'Alice', 0, 0)",
             System.Text.Crypting.Encode("pw1"))

        ' The data source name comes from the test connection string. The first profile is named
        ' after it, so Login(…, _dsn) reaches the real database.
        Dim odbc As New OdbcConnectionStringBuilder(ConnStr)
        _dsn = CStr(odbc("dsn"))
        Dim file As New CesFile(Path.Combine(_dir, "atusces.txt"))
        ' Two profiles are written: one named after the live data source, and "nodsn", which the
        ' login test expects to fail with code 1.
        For Each name In {_dsn, "nodsn"}
            Dim p = file.Profiles.AddNew()
            p.Name = name
            p.ProductId = Products.Security
            p.DBType = DatabaseType.MSSqlServer2019
            p.DBName = name
            p.DBUser = CStr(odbc("uid"))
            p.DBPassword = CStr(odbc("pwd"))
        Next
        file.Save()
        ' The Ces file path is written under both the native and the Wow6432Node key, so a 32-bit
        ' or 64-bit process finds it. Writing under HKEY_LOCAL_MACHINE needs rights to that hive.
        For Each key In {"SOFTWARE\IXTELIX\CES", "SOFTWARE\Wow6432Node\IXTELIX\CES"}
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\" & key, "Cespfad", file.Path)
        Next
    End Sub

    ''' <summary>
    ''' Only the temporary Ces directory is removed. The registry values and the Users table are
    ''' overwritten by the next test's constructor.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Walks Login through its return codes: 0 success, 1 profile without data source, 2 unknown
    ''' user, 3 wrong or missing password. It also covers the cached login a second instance can
    ''' use.
    ''' </summary>
    <Fact>
    Public Sub LoginChecksUserAndPasswordAndCachesTheLogin()
        ' dave has no password.
        Exec("INSERT INTO [Users] ([UserName], [Name], [LogOnType], [LogOnCount]) VALUES ('dave', 'Dave', 0, 0)")
        Using sec As New Ixtelix.Security.Security(Products.ObolusAdmin)
            ' "ALICE" logs on as alice, so the user name match ignores case.
            Assert.Equal(0, sec.Login("ALICE", "pw1", _dsn))
            Assert.True(sec.IsLogged)
            ' A successful login writes LastLogOn back to the user row.
            Assert.NotEqual(Date.MinValue, sec.Users.FindByUserName("alice").LastLogOn)
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\IXTELIX\Obolus\LastLogin")
                Assert.Equal(_dsn, key.GetValue("Profile"))
                ' The cached user name must not be stored as typed.
                Assert.NotEqual("ALICE", key.GetValue("UserName"))
            End Using
            ' A second instance logs on from the cached login, without a window.
            Dim cached As New Ixtelix.Security.Security(Products.ObolusAdmin) With {.LoginTimeout = 5}
            ' The parameterless Login takes the cached login from the registry instead of showing
            ' the logon window.
            Assert.Equal(0, cached.Login())
            Assert.Equal("ALICE", cached.LoggedName)

            Assert.Equal(3, sec.Login("alice", "wrong", _dsn))
            ' Unlike the user name, the password is compared with case, so "PW1" fails with 3.
            Assert.Equal(3, sec.Login("alice", "PW1", _dsn))
            ' dave has no stored password, and the test expects any supplied password to be
            ' refused.
            Assert.Equal(3, sec.Login("dave", "pw1", _dsn))
            Assert.Equal(2, sec.Login("bob", "pw1", _dsn))
            ' A failed attempt clears the logged-on state left by the earlier success.
            Assert.False(sec.IsLogged)
            ' The profile "nodsn" names no ODBC data source.
            Assert.Equal(1, sec.Login("alice", "pw1", "nodsn"))
            Assert.Equal(0, sec.Login("alice", "pw1", _dsn))
            sec.Logout()
            ' Logout deletes the cached login key, so a later parameterless Login must ask again.
            Assert.Null(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\IXTELIX\Obolus\LastLogin"))
        End Using
    End Sub

    <Fact>
    Public Sub UsersAddsAUserAndSavesIt()
        Using sec As New Ixtelix.Security.Security(Products.AnlagenAdmin)
            ' ProfileName chooses the database that Users reads from and saves to.
            sec.ProfileName = _dsn
            sec.Users.Add(New User With {.UserName = "carol", .Password = "pw3", .Name = "Carol", .LogOnType = LogOnTypes.NoPasswordPrompt})
            Assert.True(sec.Users.Save())
            ' carol gets Id 2 because alice was inserted with explicit Id 1 and AUTO_INCREMENT
            ' continues from there.
            Assert.Equal(2, sec.Users.FindByUserName("carol").Id)
            ' Login with explicit credentials still succeeds for a NoPasswordPrompt user when the
            ' password is correct.
            Assert.Equal(0, sec.Login("carol", "pw3", _dsn))
        End Using
        ' The password is stored encoded, as the schema marks it.
        Using conn As New OdbcConnection(ConnStr), cmd As New OdbcCommand("SELECT [Password], [LogOnType] FROM [Users] WHERE [UserName] = 'carol'", conn)
            conn.Open()
            Using rdr = cmd.ExecuteReader()
                Assert.True(rdr.Read())
                Assert.Equal("pw3", System.Text.Crypting.Decode(rdr.GetString(0)))
                Assert.Equal(CInt(LogOnTypes.NoPasswordPrompt), rdr.GetInt32(1))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LogonWindowLogsOn()
        ' Login() with no arguments shows a modal window. This Windows Forms timer ticks inside
        ' that window's message loop and fills it in.
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick,
            Sub()
                ' Until the logon window opens there is nothing to fill, so the tick waits for the
                ' next interval.
                If Application.OpenForms.Count = 0 Then Return
                ' Stopping first keeps the handler from filling the form again while the login
                ' runs.
                timer.Stop()
                Dim form = Application.OpenForms(0)
                form.Controls.Find("txtUserName", True)(0).Text = "alice"
                form.Controls.Find("txtPassword", True)(0).Text = "pw1"
                Dim profiles = DirectCast(form.Controls.Find("cboProfile", True)(0), ComboBox)
                ' FindStringExact picks the profile by its exact name, not by its position in the
                ' list.
                profiles.SelectedIndex = profiles.FindStringExact(_dsn)
                DirectCast(form.Controls.Find("cmdLogin", True)(0), Button).PerformClick()
            End Sub
        timer.Start()
        Using sec As New Ixtelix.Security.Security(Products.DbExport)
            ' Logging out first removes any cached login for this product, so Login() has to show
            ' the window.
            sec.Logout()
            Assert.Equal(0, sec.Login())
            Assert.True(sec.IsLogged)
            Assert.Equal(_dsn, sec.LoggedProfile)
        End Using
    End Sub
End Class
