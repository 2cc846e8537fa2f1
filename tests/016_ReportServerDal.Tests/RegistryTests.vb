Imports Ixtelix.Data.Core
Imports Ixtelix.ReportServer.Dal
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The connection to the report data is kept in HKEY_CURRENT_USER\Software\IXTELIX\ReportServer
''' (Mono keeps its registry in files).
''' </summary>
Public Class RegistryTests

    <Fact>
    Public Sub ReportDataConnectionIsKeptInTheRegistryUnlessSwitchedOff()
        Dim ds = ReportServerDataSet.GetInstance
        ds.DoNotStoreInRegistry = False
        ds.RepDataProviderName = ProviderName.Odbc
        ds.RepDataConnectionString = "DSN=report_data"
        Using key = Registry.CurrentUser.OpenSubKey("Software\IXTELIX\ReportServer")
            Assert.Equal("DSN=report_data", key.GetValue("RepDataConnectionString"))
        End Using

        ds.DoNotStoreInRegistry = True
        ds.RepDataProviderName = ProviderName.OleDb
        ds.RepDataConnectionString = "DSN=in_memory"
        Assert.Equal("DSN=in_memory", ds.RepDataConnectionString)

        ' Read back from the registry.
        ds.DoNotStoreInRegistry = False
        Assert.Equal("DSN=report_data", ds.RepDataConnectionString)
        Assert.Equal(ProviderName.Odbc, ds.RepDataProviderName)
    End Sub

End Class
