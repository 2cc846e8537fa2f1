Imports Ixtelix.ThirdParty.FibuInterface
Imports Ixtelix.ThirdParty.InterfaceMir
Imports Ixtelix.ThirdParty.PreInterface
Imports Xunit

''' <summary>
''' Starts the web service stand-in on 127.0.0.1 (a free port) and connects the connector that
''' QueryFactory hands out to client 1, year 2024, as a saved connection is read back.
''' </summary>
Public Class FibuServiceFixture
    Implements IDisposable

    Public ReadOnly Service As FibuWebService.FibuService
    Public ReadOnly Url As String
    Public ReadOnly Query As IQuery

    Public Sub New()
        ' Binding to port 0 lets the system pick a free port. The probe is stopped so the service
        ' can bind that port itself.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim dir = IO.Path.GetDirectoryName(GetType(FibuServiceFixture).Assembly.Location)
        ' The service data comes from fibu-data.json copied next to the test assembly.
        Service = New FibuWebService.FibuService(IO.File.ReadAllText(IO.Path.Combine(dir, "fibu-data.json")))
        Service.Start(port)
        ' The "{}" placeholder stays in the URL as the connector receives it from a saved
        ' connection.
        Url = Service.BaseUrl & "servoy-service/rest_ws/fibuWebservices/{}_rest"
        Query = QueryFactory.GetQueryInstance(FibuEnum.MirusWeb)
        ' The False argument asks for a full read (client, year and descriptions).
        ' SavedConnectionIsReadBackAndGivenOut shows that True reads only the base settings and
        ' leaves the query not ready.
        Query.ReadConnectionSettings(Connection("geheim"), False)
    End Sub

    ''' <summary>
    ''' Builds a new connection each time, so a test can change the password or year without
    ''' touching the one the shared query holds.
    ''' </summary>
    Public Function Connection(password As String) As NConnection
        Return New NConnection With {.ConnectionUri = Url, .Username = "fibu", .Password = password, .FibuClientNr = 1, .FibuGjahr = 2024}
    End Function

    ''' <summary>
    ''' Runs once after every test in the class, because the fixture is shared through
    ''' IClassFixture.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Dispose()
    End Sub
End Class

''' <summary>
''' Collects what the connector writes to Trace: without WPF (Mono) its message boxes go there.
''' </summary>
Public Class TraceLines
    Inherits TraceListener
    ''' <summary>
    ''' Write and WriteLine both append here, so a message split across calls stays together for
    ''' Assert.Contains.
    ''' </summary>
    Public ReadOnly Text As New Text.StringBuilder
    Public Overrides Sub Write(message As String)
        Text.Append(message)
    End Sub
    Public Overrides Sub WriteLine(message As String)
        Text.AppendLine(message)
    End Sub
End Class

''' <summary>
''' xUnit runs classes in the same named collection one after another, so no other class in the "web
''' service" collection runs alongside this one.
''' </summary>
<Collection("web service")>
Public Class MirusQueryTests
    Implements IClassFixture(Of FibuServiceFixture)

    Private ReadOnly fx As FibuServiceFixture
    Private ReadOnly query As IQuery

    Public Sub New(fixture As FibuServiceFixture)
        fx = fixture
        ' Every test shares this one query object, so a test that changes its connection must
        ' restore it (see the Finally in SavedConnectionIsReadBackAndGivenOut).
        query = fixture.Query
    End Sub

    <Fact>
    Public Sub ConnectionTestReportsSuccessAndFailure()
        Dim lines As New TraceLines
        ' The connection test reports through Trace here, so a listener collects its text for the
        ' assertions.
        Trace.Listeners.Add(lines)
        Try
            ' A fresh ConnectionHolder keeps this view model apart from the fixture's shared
            ' query.
            Dim vm As New MirusUrlViewModel(New ConnectionHolder)
            vm.Url = fx.Url
            vm.Username = "fibu"
            vm.Password = "geheim"
            vm.TestConnection()
            Assert.Contains("Verbindungstest: Verbindugstest war erfolgreich.", lines.Text.ToString)
            vm.Password = "falsch"
            vm.TestConnection()
            Assert.Contains("Verbindungstest: Verbindungstest ist fehlgeschlagen.", lines.Text.ToString)
            ' The failure text carries the HTTP 401 status the service returns for a wrong
            ' password.
            Assert.Contains("401", lines.Text.ToString)
        Finally
            ' Removing the listener in Finally keeps it from collecting other tests' output even
            ' when an assertion fails.
            Trace.Listeners.Remove(lines)
        End Try
    End Sub

    <Fact>
    Public Sub SavedConnectionIsReadBackAndGivenOut()
        Assert.True(query.IsReadyToQuery())
        Dim conn = query.GetConnectionSettings()
        Assert.Equal(fx.Url, conn.ConnectionUri)
        Assert.Equal("Demo AG", conn.ConnectionDescription)
        ' The year bounds come from the service data: fiscal year 2024 runs from 1 April 2024 to
        ' 30 April 2025.
        Assert.Equal(#4/1/2024#, conn.GjahrFrom)
        Assert.Equal(#4/30/2025#, conn.GjahrTo)
        ' A read that finds no year keeps a ready connection, a base-only read replaces it, and a
        ' wrong password stops at the client list.
        Dim unknownYear = fx.Connection("geheim")
        ' 2030 is not a year the service knows.
        unknownYear.FibuGjahr = 2030
        Try
            ' The read reports success yet keeps the ready 2024 connection, as the next line
            ' checks.
            Assert.True(query.ReadConnectionSettings(unknownYear, False))
            Assert.Equal(2024, query.GetConnectionSettings().FibuGjahr)
            ' A wrong password is refused when the client list is fetched, so the call returns
            ' False.
            Assert.False(query.ReadConnectionSettings(fx.Connection("falsch"), False))
            ' With True only the base settings are read. They replace the ready connection, and
            ' the query is no longer ready.
            Assert.True(query.ReadConnectionSettings(unknownYear, True))
            Assert.False(query.IsReadyToQuery())
        Finally
            ' Restores the fixture's connection so later tests in the class still query client 1,
            ' year 2024.
            query.ReadConnectionSettings(fx.Connection("geheim"), False)
        End Try
    End Sub

    <Fact>
    Public Sub AccountsAreRead()
        Dim accounts = query.GetKontoList().Value.ToList()
        ' Accounts come back in account-number order.
        Assert.Equal({"1000", "3000", "4000"}, accounts.Select(Function(a) a.Id))
        Assert.Equal(-1300, accounts(0).Balance)
        Assert.Equal(NSubType.Aktiv, accounts(0).SubType)
        Assert.Equal(NAccountingType.BalanceSheet, accounts(0).AccountingType)
        Assert.Equal(900, accounts(1).Balance)
        Assert.Equal(NSubType.Ertrag, accounts(1).SubType)
        Assert.Equal(New Guid("00000000-0000-0000-0000-000000004000"), accounts(2).Oid)
        ' The True overload leaves out 1000, the balance-sheet account, and returns 3000 and 4000.
        Dim earnings = query.GetKontoList(True)
        Assert.Equal(NResponseCode.Success, earnings.Code)
        Assert.Equal({"3000", "4000"}, earnings.Value.Select(Function(a) a.Id))
    End Sub

    <Fact>
    Public Sub CostCentresAreRead()
        Dim centre = Assert.Single(query.GetKostenstelleList().Value)
        Assert.Equal("100", centre.Id)
        Assert.Equal("Liegenschaft A", centre.Name)
    End Sub

    <Fact>
    Public Sub PeriodsAreRead()
        Dim periods = query.GetPeriodeList().Value.ToList()
        ' A period prints as year and month number, for example "2024.4" for April 2024, which
        ' matches "Mai 2024" for "2024.5".
        Assert.Equal({"2024.4", "2024.5"}, periods.Select(Function(p) p.ToString))
        Assert.Equal(1, periods(0).Status)
        Assert.Equal("Mai 2024", periods(1).Bezeichnung)
        Assert.Equal(New Guid("00000000-0000-0000-0000-000000002024"), periods(1).OidJahr)
    End Sub

    <Fact>
    Public Sub NumberRangesAreRead()
        Dim range = Assert.Single(query.GetNrKreisList().Value)
        Assert.Equal("Hauptbuch", range.Name)
        Assert.Equal(New Guid("00000000-0000-0000-0000-0000000000a1"), range.Oid)
    End Sub

    <Fact>
    Public Sub BookingsAreRead()
        ' R-2 was changed in June.
        Dim booking = Assert.Single(query.GetBuchungList(True, #5/1/2024#, #5/31/2024#).Value)
        Assert.Equal(1001, booking.BelegId)
        Assert.Equal(#5/15/2024#, booking.Datum)
        Assert.Equal(New Guid("00000000-0000-0000-0000-000000000501"), booking.OidPeriode)
        Dim lines = booking.Positionen.ToList()
        ' A multi-line description keeps its vbCrLf line break.
        Assert.Equal("Unterhalt" & vbCrLf & "Mai", lines(0).Beschreibung)
        Assert.Equal("Kasse", lines(1).Beschreibung)
        Assert.Equal(2, lines(1).Sollhaben)
        ' Only the first line carries a cost schema (700); the second line's list is empty, not
        ' Nothing.
        Assert.Equal(700, Assert.Single(lines(0).KostenSchemas).Betrag)
        Assert.Empty(lines(1).KostenSchemas)
        ' Deleted bookings are read separately over the same date range.
        Dim deleted = Assert.Single(query.GetDelBuchungList(#5/1/2024#, #5/31/2024#).Value)
        Assert.Equal(#5/20/2024#, deleted.DelDate)
    End Sub

    <Fact>
    Public Sub BudgetsAreRead()
        Dim budget = query.GetBudgetList().Value.First(Function(b) b.OidPeriode = New Guid("00000000-0000-0000-0000-000000000401"))
        Assert.Equal(8000, budget.Betrag)
        Assert.Equal(New Guid("00000000-0000-0000-0000-000000004000"), budget.OidKonto)
    End Sub

    <Fact>
    Public Sub ChartOfAccountsIsBuilt()
        Dim root = query.GetKontenplanTree().Value
        ' The root's direct children are the group G-ER and the counter node Z-1.
        Assert.Equal({"G-ER", "Z-1"}, root.DirectChildren.Select(Function(n) n.Id))
        Dim group = CType(root.DirectChildren(0), NPlanNode)
        Dim account = CType(Assert.Single(group.DirectChildren), IKontenplanNode)
        Assert.Equal("4000", account.KontoNr)
        Assert.Equal(NPlanArt.Group, group.Artung)
        Dim counter = Assert.Single(CType(root.DirectChildren(1), NPlanNode).ZaehlerDefinition)
        ' The counter refers to the very node instance of G-ER in the tree, not to a copy, so the
        ' tree resolves references after it is built.
        Assert.Same(group, counter.Node)
        Assert.Equal(NCounterOperation.Minus, counter.Operation)
    End Sub

    <Fact>
    Public Sub BookingIsPostedAndServedBack()
        Dim booking As New NBooking With {.BelegNr = "R-77", .Datum = #5/21/2024#, .Buchungsart = 1,
            .OidPeriode = New Guid("00000000-0000-0000-0000-000000000501"),
            .Positionen = {New NBookPosition With {.Beschreibung = "Reparatur", .Betrag = 250.5, .KontoNr = "4000", .Sollhaben = 1, .CostCenterNr = "100"},
                           New NBookPosition With {.Beschreibung = "Reparatur", .Betrag = 250.5, .KontoNr = "1000", .Sollhaben = 2}}}
        ' On success, result.Value carries the new BelegId that the service assigned, which the
        ' read-back below must match.
        Dim result = query.ImportBuchung(booking)
        Assert.Equal(NResponseCode.Success, result.Code)
        Dim served = query.GetBuchungList().Value.Single(Function(b) b.BelegNr = "R-77")
        Assert.Equal(result.Value, served.BelegId)
        Assert.Equal(#5/21/2024#, served.Datum)
        Assert.Equal({250.5, 250.5}, served.Positionen.Select(Function(p) p.Betrag))
        ' The cost centre set on the first line survives the round trip.
        Assert.Equal("100", served.Positionen.First.CostCenterNr)
    End Sub

    <Fact>
    Public Sub BookingErrorRepliesAreReported()
        Dim line As New NBookPosition With {.Beschreibung = "x", .Betrag = 1, .KontoNr = "4000", .Sollhaben = 1}
        ' R-1 already exists in the service data, so posting it again is refused.
        Dim twice = query.ImportBuchung(New NBooking With {.BelegNr = "R-1", .Datum = #5/2/2024#, .Positionen = {line}})
        Assert.Equal(NResponseCode.exceptionOccured, twice.Code)
        ' On a refused posting, Value is RegexMatcher.FAIL_INT instead of a BelegId, and Message
        ' carries the service's own text.
        Assert.Equal(RegexMatcher.FAIL_INT, twice.Value)
        Assert.Equal("Eine Buchung mit BelegNr R-1 ist bereits vorhanden", twice.Message)
        ' The same line object is reused with an account number the service does not know.
        line.KontoNr = "9999"
        Dim noAccount = query.ImportBuchung(New NBooking With {.BelegNr = "R-78", .Datum = #5/2/2024#, .Positionen = {line}})
        ' An unknown account is reported as an invalid dataset, not as an exception reply.
        Assert.Equal(NResponseCode.invalidMirusDataset, noAccount.Code)
        Assert.Equal("Konto nicht gefunden: 9999", noAccount.Message)
    End Sub

    <Fact>
    Public Sub BudgetsArePostedAndClosedPeriodIsReported()
        Dim konto = New Guid("00000000-0000-0000-0000-000000003000")
        Dim mai = New Guid("00000000-0000-0000-0000-000000000501")
        Dim result = query.ImportBudget({New NBudget With {.Betrag = 1200, .OidKonto = konto, .OidPeriode = mai}})
        Assert.Equal(NResponseCode.Success, result.Code)
        Assert.Equal("Budget erfolgreich übergeben", result.Message)
        ' The posted May budget can be read back by its account with the amount sent.
        Assert.Equal(1200, query.GetBudgetList().Value.Single(Function(b) b.OidKonto = konto).Betrag)
        ' KontoNr and Periode are not needed to post but feed the error text, which names "3000"
        ' and "April".
        Dim closed = query.ImportBudget({New NBudget With {.Betrag = 5, .KontoNr = "3000", .Periode = "April", .OidKonto = konto,
                                                            .OidPeriode = New Guid("00000000-0000-0000-0000-000000000401")}})
        Assert.Equal(NResponseCode.invalidMirusDataset, closed.Code)
        Assert.Contains("Budget für Konto ""3000"" der Periode ""April"" konnte nicht übergeben werden.", closed.Message)
        Assert.Contains("Die Periode April 2024  ist schon abgeschlossen.", closed.Message)
    End Sub
End Class
