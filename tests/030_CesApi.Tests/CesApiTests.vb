Imports System.IO
Imports Ixtelix.Ces.Api
Imports Ixtelix.Data.Core
Imports Xunit

''' <summary>
''' xUnit calls Dispose after each test, which removes that test's own GUID-named folder.
''' </summary>
Public Class CesApiTests
    Implements IDisposable
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "cesapi_" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' NewProfile derives each value from the name. For example, "KoreA" gives KoreA_db, user_KoreA
    ''' and secret_KoreA.
    ''' </summary>
    Private Function NewProfile(file As CesFile, name As String, product As Products, dbType As DatabaseType) As CesProfile
        Dim p = file.Profiles.AddNew()
        p.Name = name
        p.ProductId = product
        p.DBName = name & "_db"
        p.DBServerName = "srv\inst"
        p.DBUser = "user_" & name
        p.DBPassword = "secret_" & name
        p.DBType = dbType
        Return p
    End Function

    Private Function CreateCesFile() As String
        Dim filePath = Path.Combine(_dir, "atusces.txt")
        Dim file As New CesFile(filePath)
        ' The file holds two Kore profiles and one Anbu profile. KoreB uses SqlAnywhere with a
        ' DBPath, and AnbuA sets ConnectionType to SqlNative.
        NewProfile(file, "KoreA", Products.Kore, DatabaseType.MSSqlServer2019)
        NewProfile(file, "KoreB", Products.Kore, DatabaseType.SqlAnywhere).DBPath = "/data/db"
        NewProfile(file, "AnbuA", Products.Anbu, DatabaseType.MSSqlServer2017).ConnectionType = ConnectionType.SqlNative
        file.Save()
        Return filePath
    End Function

    <Fact>
    Public Sub CesFileIsSavedAndReadBackEqual()
        Dim filePath = CreateCesFile()
        ' The password is not written to the file in plain text.
        Assert.DoesNotContain("secret_KoreA", IO.File.ReadAllText(filePath))

        Dim file As New CesFile(filePath)
        ' A file saved with no password set reads back with the asserted default.
        Assert.Equal("PWCES", file.Password)
        Assert.Equal(3, file.Profiles.Count)
        Assert.Equal({"KoreA", "KoreB"}, file(Products.Kore).Select(Function(p) p.Name).OrderBy(Function(n) n))
        ' The first profile of a product became its default, the second not.
        Assert.Equal("KoreA", file.DefaultProfile(Products.Kore).Name)
        Assert.Equal("AnbuA", file.DefaultProfile(Products.Anbu).Name)
        Assert.Null(file.DefaultProfile(Products.DBInterface))

        ' Profile lookup ignores case: "korea" finds KoreA.
        Dim a = file.Profiles("korea")
        Assert.Equal(DatabaseType.MSSqlServer2019, a.DBType)
        Assert.Equal("KoreA_db", a.DBName)
        Assert.Equal("srv\inst", a.DBServerName)
        Assert.Equal("secret_KoreA", a.DBPassword)
        ' A profile whose ConnectionType was never set reads back as SqlOdbc.
        Assert.Equal(ConnectionType.SqlOdbc, a.ConnectionType)
        ' NewProfile set DBUser before DBType, so choosing SqlAnywhere afterwards overwrote
        ' "user_KoreB".
        Dim b = file.Profiles("KoreB")
        ' Choosing SQL Anywhere sets its fixed login, which the file keeps.
        Assert.Equal("DBA", b.DBUser)
        Assert.Equal("/data/db", b.DBPath)
        Assert.Equal(ConnectionType.SqlNative, file.Profiles("AnbuA").ConnectionType)
        ' A name that differs only in case from an existing one is refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() file.Profiles.Add(New CesProfile(file) With {.Name = "KOREA"}))
        ' A password set by the user is kept when the file is saved to a new path.
        file.Password = "geheim"
        Dim copyPath = Path.Combine(_dir, "kopie.txt")
        file.Save(copyPath)
        Assert.Equal("geheim", New CesFile(copyPath).Password)
    End Sub

    <Fact>
    Public Sub ProfileGivesConnectionStringAndProvider()
        ' Both registry keys point to the same file, so the assertion holds under either view of
        ' the registry.
        Dim filePath = CreateCesFile()
        ' ConnectionInfo reads the first key, CesFile.GetCesPathFromRegistry the second on a 64-bit process.
        For Each key In {"SOFTWARE\IXTELIX\CES", "SOFTWARE\Wow6432Node\IXTELIX\CES"}
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\" & key, "Cespfad", filePath)
        Next
        Assert.Equal(filePath, CesFile.GetCesPathFromRegistry())

        ' The KoreA profile, with its 2019 server type and default connection type, yields an ODBC
        ' string whose DSN is the profile name and whose uid is the profile's user.
        Dim info As New ConnectionInfo With {.ProfileName = "KoreA"}
        Assert.Equal(ProviderName.Odbc, info.ProviderName)
        Dim odbc As New Odbc.OdbcConnectionStringBuilder(info.ConnectionString)
        Assert.Equal("KoreA", odbc("Dsn"))
        Assert.Equal("user_KoreA", odbc("uid"))

        ' The SqlNative profile switches the provider to the SQL client and puts the server,
        ' database and password into the string.
        info.ProfileName = "AnbuA"
        Assert.Equal(ProviderName.Sql, info.ProviderName)
        Dim sql As New SqlClient.SqlConnectionStringBuilder(info.ConnectionString)
        Assert.Equal("srv\inst", sql.DataSource)
        Assert.Equal("AnbuA_db", sql.InitialCatalog)
        Assert.Equal("secret_AnbuA", sql.Password)
        ' A trusted connection needs no user or password.
        Dim anbu = New CesFile(filePath).Profiles("AnbuA")
        anbu.TrustedConnection = True
        anbu.DBUser = ""
        anbu.DBPassword = ""
        Assert.True(New SqlClient.SqlConnectionStringBuilder(anbu.ConnectionString).IntegratedSecurity)

        ' An unknown name throws, and the asserts show the info then holds no profile.
        Assert.Throws(Of InvalidOperationException)(Sub() info.ProfileName = "missing")
        Assert.Null(info.CesProfile)
    End Sub

    <Fact>
    Public Sub CustomersAreSavedToXmlAndLoaded()
        Dim xmlPath = Path.Combine(_dir, "kunden.xml")
        ' The folder is created here because no CesFile has been saved in this test.
        Directory.CreateDirectory(_dir)
        Dim list As New Customers
        list.Add(New Customer With {.CompanyName = "Muster AG", .CustomerNumber = "10042", .CreationDate = #2024-05-01#, .IsInactive = True})
        list.SaveCustomersToXml(xmlPath)

        Dim loaded As New Customers
        loaded.LoadCustomersFromXml(xmlPath)
        ' Loading sets CustomerFolder to the folder of the XML file.
        Assert.Equal(_dir, loaded.CustomerFolder)
        Dim c = Assert.Single(loaded)
        Assert.Equal("Muster AG", c.CompanyName)
        Assert.Equal(#2024-05-01#, c.CreationDate.Value)
        Assert.True(c.IsInactive)
        ' EditDate stays Nothing when it was never set.
        Assert.Null(c.EditDate)
        ' GetCesFilePath joins the base path, the customer number and atusces.txt; GetShareName
        ' appends "$" to the number.
        Assert.Equal(Path.Combine("/k", "10042", "atusces.txt"), c.GetCesFilePath("/k"))
        Assert.Equal("10042$", c.GetShareName())
    End Sub

    Private Shared Function TypesOf(p As CesProfile) As List(Of DatabaseType)
        ' TypesOf unwraps each catalogue item's Value as a DatabaseType.
        Return p.DatabaseList.Cast(Of Ixtelix.Core.CboItem).Select(Function(i) CType(i.Value, DatabaseType)).ToList()
    End Function

    <Fact>
    Public Sub DatabaseTypeCatalogueListsTheTypesOfTheProduct()
        Dim file As New CesFile(Path.Combine(_dir, "atusces.txt"))
        Dim p = file.Profiles.AddNew()
        p.ProductId = Products.Kore
        Dim kore = TypesOf(p)
        ' The list begins with Unknown and then holds only the types of the chosen product.
        Assert.Equal(DatabaseType.Unknown, kore(0))
        Assert.Contains(DatabaseType.SqlAnywhere, kore)
        Assert.Contains(DatabaseType.MSSqlServer2019, kore)
        Assert.DoesNotContain(DatabaseType.MSSqlServer2000, kore)
        Assert.DoesNotContain(DatabaseType.Topal, kore)
        ' Changing ProductId rebuilds the list, which now includes Topal.
        p.ProductId = Products.DBInterface
        Assert.Contains(DatabaseType.Topal, TypesOf(p))
    End Sub
End Class
