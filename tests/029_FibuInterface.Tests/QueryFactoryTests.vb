Imports Ixtelix.ThirdParty.FibuInterface
Imports Ixtelix.ThirdParty.InterfaceMir
Imports Xunit

Public Class QueryFactoryTests
    <Fact>
    Public Sub OnlyTheWebServiceConnectorIsRegistered()
        Dim created = QueryFactory.CreateQueryInstance(FibuEnum.MirusWeb)
        Assert.IsType(Of MirusQuery)(created)
        ' Once made, the instance is handed out whatever is asked for.
        Assert.Same(created, QueryFactory.GetQueryInstance(FibuEnum.Sage))
        Assert.Throws(Of KeyNotFoundException)(Function() QueryFactory.CreateQueryInstance(FibuEnum.Topal))
    End Sub
End Class
