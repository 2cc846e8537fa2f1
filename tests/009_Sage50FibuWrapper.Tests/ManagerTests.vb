Imports Ixtelix.ThirdParty.Sage50FibuWrapper
Imports Xunit

''' <summary>
''' Reads a client of the Sage 50 COM stand-in (sage-mandant.xml) through the wrapper.
''' </summary>
Public Class ManagerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance per test, so each test gets its own Manager, logged on in the
    ''' constructor and disposed afterwards.
    ''' </summary>
    Private ReadOnly mgr As New Manager

    Public Sub New()
        mgr.Login(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ManagerTests).Assembly.Location), "sage-mandant.xml"), "sage", "fibu50")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mgr.Dispose()
    End Sub

    ''' <summary>
    ''' Enumerating Bookings follows the current search filter, so the result changes after each
    ''' SetSearchObj call.
    ''' </summary>
    Private Function Docs() As List(Of String)
        Dim result As New List(Of String)
        For Each b In mgr.Bookings
            result.Add(b.BelegNr & "/" & b.BelegIndex)
        Next
        Return result
    End Function

    <Fact>
    Public Sub BookingsAreReadAndFiltered()
        Assert.Equal({"1/1", "2/1", "3/1", "3/2", "4/1"}, Docs())
        Assert.Equal(5, mgr.Bookings.Count)
        Dim third = mgr.Bookings(2)
        ' ToString joins document number, index, account, text and open-item number with "; ".
        Assert.Equal("3; 1; 1020; Zahlung R-1; OPNr: R-1", third.ToString)
        Assert.Equal(#3/20/2024#, third.Datum)
        Assert.Equal(Source.DebiNT, third.Ursprung)
        Assert.Equal(1080, third.OpenInvoice.BetragFaktura)
        ' Filtering by document number keeps both index lines of document 3.
        mgr.Bookings.SetSearchObj(SortKey.DocumentNr, "3")
        Assert.Equal({"3/1", "3/2"}, Docs())
        mgr.Bookings.SetSearchObj(SortKey.Account, "1100")
        Assert.Equal({"1/1", "2/1"}, Docs())
        mgr.Bookings.SetSearchObj(SortKey.PKnr, "200")
        Assert.Equal({"2/1", "3/2"}, Docs())
        ' "r-1" matches the open-item number R-1, so the OPnr filter ignores case.
        mgr.Bookings.SetSearchObj(SortKey.OPnr, "r-1")
        Assert.Equal({"1/1", "3/1"}, Docs())
        ' A filter that matches nothing leaves an empty enumeration rather than throwing.
        mgr.Bookings.SetSearchObj(SortKey.Account, "9999")
        Assert.Empty(Docs())
        mgr.Bookings.SetSearchObj(SortKey.DocumentNr, "4")
        ' With the filter on document 4, index 0 is expected to be booking 4/1, which has no open
        ' invoice.
        Assert.Null(mgr.Bookings(0).OpenInvoice)
    End Sub

    <Fact>
    Public Sub OpenInvoicesAreRead()
        Dim numbers As New List(Of String)
        For Each op In mgr.OpenInvoices
            numbers.Add(op.OPNr)
        Next
        Assert.Equal({"R-1", "R-2"}, numbers)
        Assert.Equal(2, mgr.OpenInvoices.Count)
        ' OpenInvoices can be indexed by open-item number as well as by position.
        Assert.Equal("Beispiel GmbH", mgr.OpenInvoices("R-2").PersonAccount.Bezeichnung)
        Assert.Equal("A1", mgr.OpenInvoices(0).AdrId)
        ' An unknown open-item number gives Nothing instead of an exception.
        Assert.Null(mgr.OpenInvoices("R-9"))
    End Sub

    <Fact>
    Public Sub PersonAccountsAndAddressesAreRead()
        Dim names As New List(Of String)
        For Each pk In mgr.PersonAccounts
            names.Add(pk.Kurzname)
        Next
        Assert.Equal({"MUSTER", "BEISPIEL", "OHNE"}, names)
        Assert.Equal(3, mgr.PersonAccounts.Count)
        ' An address prints as id, name, postcode and place.
        Assert.Equal("A1 Muster AG 8001 Zürich", mgr.PersonAccounts.ItemByPkNr(100).Address.ToString)
        ' Person account 300 exists but has no address.
        Assert.Null(mgr.PersonAccounts.ItemByPkNr(300).Address)
        Assert.Null(mgr.PersonAccounts.ItemByPkNr(999))
        Dim places As New List(Of String)
        For Each adr In mgr.Addresses
            places.Add(adr.Ort)
        Next
        Assert.Equal({"Zürich", "Bern"}, places)
        ' Addresses can be indexed by address id or by position.
        Assert.Equal("Marktgasse 5", mgr.Addresses("A2").Strasse)
        Assert.Equal("Bern", mgr.Addresses(1).Ort)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        ' A separate Manager keeps the failed login away from the one the constructor logged on.
        Using other As New Manager
            Assert.Throws(Of InvalidOperationException)(Sub() other.Login(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ManagerTests).Assembly.Location), "sage-mandant.xml"), "sage", "x"))
            ' After the refused login no client is set.
            Assert.Null(other.FibuClient)
        End Using
    End Sub
End Class
