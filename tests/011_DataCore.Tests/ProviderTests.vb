Imports Ixtelix.Data.Core
Imports Xunit

Public Class ProviderTests
    <Fact>
    Public Sub OdbcConnectionIsCreated()
        Dim cn = DbProviderExtensions.CreateDbConnection(ProviderName.Odbc, "DSN=none")
        Assert.IsType(Of System.Data.Odbc.OdbcConnection)(cn)
    End Sub
End Class
