' Implements IQuery against the Mirus API: connection setup, list queries for accounts, cost
' centers, bookings, deleted bookings, periods, budgets, number ranges and the chart-of-accounts
' tree, and posting of bookings and budgets. Every call goes through one connection held in
' MirusClassFactory.ConnectionInstance, so all MirusQuery instances share it. Most queries need a
' current mandant (CurrMandant), and many also need a current year (CurrGjahr); both must be set
' first through SetupManGjahr or ReadConnectionSettings. Reads prepare a request on
' conn.RequestAPI, fetch raw records through QuerryUtility.GetMirusList, convert them with a
' normalizer and pipe the response code and message into an NResult.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Ixtelix.ThirdParty.PreInterface

Public Class MirusQuery
    Implements IQuery

    Const NO_FIBU_MANDANT As String = "Kein Fibu Mandant ausgewählt"
    Const NO_FIBU_YEAR As String = "Kein Fibu Jahr ausgewählt"

    ''' <summary>
    ''' Reads and writes go to the shared factory instance, so replacing the connection here affects
    ''' every other user of it.
    ''' </summary>
    Private Property conn As ConnectionSetter
        Get
            Return MirusClassFactory.ConnectionInstance
        End Get
        Set(value As ConnectionSetter)
            MirusClassFactory.ConnectionInstance = value
        End Set
    End Property

    Public Function IsReadyToQuery() As Boolean Implements IQuery.IsReadyToQuery
        Return conn.IsReadyToQuery()
    End Function

    Public Sub SetupBaseConnection() Implements IQuery.SetupBaseConnection
        conn.SetupMirusBaseConnection()
    End Sub

    Public Function SetupManGjahr() As Boolean Implements IQuery.SetupManGjahr
        Return conn.SetupMirusManGjahr()
    End Function

    Public Function GetConnectionSettings() As NConnection Implements IQuery.GetConnectionSettings
        ' The normalizer is built from the current connection and exposes its settings as an
        ' NConnection.
        Dim conSettings As New MirusConnectionNormalizer(conn)
        Return conSettings.NConnection
    End Function

    Public Function ReadConnectionSettings(connectionSettings As NConnection, baseOnly As Boolean) As Boolean Implements IQuery.ReadConnectionSettings
        Try
            Dim conSettings As MirusConnectionNormalizer = Nothing
            conSettings = New MirusConnectionNormalizer(connectionSettings, baseOnly)
            ' A base-only read always replaces the connection. A full read replaces it when the
            ' new connection is ready to query or when the current one is not, so a ready
            ' connection is kept if the new settings are not ready.
            If baseOnly Then
                conn = conSettings.ConnHolder
            ElseIf conSettings.ConnHolder.IsReadyToQuery Or Not conn.IsReadyToQuery Then
                conn = conSettings.ConnHolder
            End If
            Return True
        Catch ex As Exception
            ' Any exception, including one from the normalizer constructor, is shown to the user
            ' and reported as False.
            ShowMessage(ex.Message, "ReadConnectionSettings - Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Method for receiving a complete list of accounts, based on the current chosen accounting year.
    ''' </summary>
    ''' <returns>Error or Successful with the List of accounts</returns>
    Public Function GetKontoList(Optional withoutBalanceSheetAcc As Boolean = False) As NResult(Of IEnumerable(Of NAccount)) Implements IQuery.GetKontoList
        Dim result As NResult(Of IEnumerable(Of NAccount))
        ' GetGenericList performs the mandant and year checks and adds the request parameters;
        ' "konto" is the category passed to PrepareRequest.
        result = GetGenericList(Of Konto, NAccount, KontoNormalizer)("konto")

        ' On failure the code and message are kept and the value is dropped. When
        ' withoutBalanceSheetAcc is set, a new result with the same code and message holds only
        ' the accounts that are not Bilanzkonto.
        If result.Code <> NResponseCode.DataRecived_OK Then
            Return NResult(Of IEnumerable(Of NAccount)).Pipe(result, Nothing)
        ElseIf withoutBalanceSheetAcc Then
            Return New NResult(Of IEnumerable(Of NAccount))(result.Code, result.Message, result.Value.Where(Function(itm) itm.AccountingType <> NAccountingType.Bilanzkonto).ToList)
        End If

        Return result

    End Function


    Public Function GetKostenstelleList() As NResult(Of IEnumerable(Of NAccount)) Implements IQuery.GetKostenstelleList
        Return GetGenericList(Of Kostenstelle, NAccount, KostenstelleNormalizer)("kostenstelle")
    End Function


    Public Function GetBuchungList(Optional nurErfolg As Boolean = False) As NResult(Of IEnumerable(Of NBooking)) Implements IQuery.GetBuchungList
        Dim paramBuilder = New Dictionary(Of String, String)
        ' The nurerfolg flag is sent as "1" or "0", next to the mandant and year parameters that
        ' GetGenericList adds.
        If nurErfolg Then
            paramBuilder.Add("nurerfolg", "1")
        Else
            paramBuilder.Add("nurerfolg", "0")
        End If

        Return GetGenericList(Of Buchung, NBooking, BuchungNormalizer)("buchung", paramBuilder)
    End Function

    ''' <summary>
    ''' Mirus Buchungen holen
    ''' </summary>
    ''' <param name="nurErfolg">Nur Erfolgsrelevant (Konten-Kontenklasse 4-9)</param>
    ''' <param name="mutDateFrom">Buch.Änderungsdatum vom</param>
    ''' <param name="mutDateTo">Buch.Änderungsdatum bis</param>
    ''' <returns></returns>
    Public Function GetBuchungList(nurErfolg As Boolean, mutDateFrom As Date, mutDateTo As Date) As NResult(Of IEnumerable(Of NBooking)) Implements IQuery.GetBuchungList
        Dim paramBuilder = New Dictionary(Of String, String)
        If nurErfolg Then
            paramBuilder.Add("nurerfolg", "1")
        Else
            paramBuilder.Add("nurerfolg", "0")
        End If
        ' Modification dates are sent as yyyy-MM-dd strings, so their time part is dropped.
        paramBuilder.Add("moddatumvon", mutDateFrom.ToString("yyyy-MM-dd"))
        paramBuilder.Add("moddatumbis", mutDateTo.ToString("yyyy-MM-dd"))

        Return GetGenericList(Of Buchung, NBooking, BuchungNormalizer)("buchung", paramBuilder)
    End Function

    Public Function GetDelBuchungList(mutDateFrom As Date, mutDateTo As Date) As NResult(Of IEnumerable(Of NDelBooking)) Implements IQuery.GetDelBuchungList
        Dim result As NResult(Of IEnumerable(Of NDelBooking))

        ' Only a mandant is needed here. GetGenericListCore is called directly, so there is no
        ' year check and no oidjahr parameter is sent.
        If conn.CurrMandant Is Nothing Then
            result = New NResult(Of IEnumerable(Of NDelBooking))(NResponseCode.Data_Empty, NO_FIBU_MANDANT, Nothing)
        Else
            Dim paramCollection = New Dictionary(Of String, String)
            paramCollection.Add("mandantnr", conn.CurrMandant.mandantnr.ToString)
            paramCollection.Add("moddatumvon", mutDateFrom.ToString("yyyy-MM-dd"))
            paramCollection.Add("moddatumbis", mutDateTo.ToString("yyyy-MM-dd"))
            result = GetGenericListCore(Of DelBuchungen, NDelBooking, DelBuchungNormalizer)("getdelbuch", paramCollection)
        End If

        Return result
    End Function


    Public Function GetPeriodeList() As NResult(Of IEnumerable(Of NPeriod)) Implements IQuery.GetPeriodeList
        Dim result As NResult(Of IEnumerable(Of NPeriod))

        If conn.CurrMandant Is Nothing Then
            result = New NResult(Of IEnumerable(Of NPeriod))(NResponseCode.Data_Empty, NO_FIBU_MANDANT, Nothing)
            Return result
        End If

        ' Periods are requested per mandant only; no year is checked or sent, and the second
        ' parameter pair is left as Nothing.
        conn.RequestAPI.PrepareRequest("periode", "mandantnr", conn.CurrMandant.mandantnr.ToString, Nothing, Nothing)

        Dim mirlist = QuerryUtility.GetMirusList(Of Periode)(conn.RequestAPI)
        ' Only an OK response is converted; any other code is piped on with no value.
        If mirlist.Code = NResponseCode.DataRecived_OK Then
            Dim converted = BasicUtility.ConvertAll(Of Periode, NPeriod, PeriodeNormalizer)(mirlist.Value)

            result = NResult(Of IEnumerable(Of NPeriod)).Pipe(mirlist, converted)
        Else
            result = NResult(Of IEnumerable(Of NPeriod)).Pipe(mirlist, Nothing)
        End If

        Return result
    End Function

    Public Function GetBudgetList() As NResult(Of IEnumerable(Of NBudget)) Implements IQuery.GetBudgetList
        Return GetGenericList(Of Budget, NBudget, BudgetNormalizer)("budget")
    End Function

    Public Function GetNrKreisList() As NResult(Of IEnumerable(Of NNrRange)) Implements IQuery.GetNrKreisList
        Dim result As NResult(Of IEnumerable(Of NNrRange))

        If conn.CurrMandant Is Nothing Then
            result = New NResult(Of IEnumerable(Of NNrRange))(NResponseCode.Data_Empty, NO_FIBU_MANDANT, Nothing)
            Return result
        End If

        ' As with periods, number ranges are filtered by mandant only.
        conn.RequestAPI.PrepareRequest("nrkreis", "mandantnr", conn.CurrMandant.mandantnr.ToString, Nothing, Nothing)
        Dim mirlist = QuerryUtility.GetMirusList(Of NrKreis)(conn.RequestAPI)
        If mirlist.Code = NResponseCode.DataRecived_OK Then
            Dim converted = BasicUtility.ConvertAll(Of NrKreis, NNrRange, NrKreisNormalizer)(mirlist.Value)

            result = NResult(Of IEnumerable(Of NNrRange)).Pipe(mirlist, converted)
        Else
            result = NResult(Of IEnumerable(Of NNrRange)).Pipe(mirlist, Nothing)
        End If

        Return result
    End Function

    Public Function GetKontenplanTree() As NResult(Of NPlanNode) Implements IQuery.GetKontenplanTree
        If conn.CurrMandant Is Nothing Then
            Return New NResult(Of NPlanNode)(NResponseCode.Data_Empty, NO_FIBU_MANDANT, Nothing)
        ElseIf conn.CurrGjahr Is Nothing Then
            Return New NResult(Of NPlanNode)(NResponseCode.Data_Empty, NO_FIBU_YEAR, Nothing)
        End If
        ' Two requests run in order: the first lists the charts of accounts for the mandant and
        ' year, and the second fetches the definitions of the chosen chart by its oid.
        conn.RequestAPI.PrepareRequest("kontenplan", "mandantnr", conn.CurrMandant.mandantnr.ToString, "oidjahr", conn.CurrGjahr.oid)

        Dim mirKotList = QuerryUtility.GetMirusList(Of Kontenplan)(conn.RequestAPI)
        If mirKotList.Code <> NResponseCode.DataRecived_OK Then
            Return NResult(Of NPlanNode).Pipe(mirKotList, Nothing)
        End If

        ' The first chart flagged hauptktoplan = 1 is used. If no chart is flagged, an
        ' InvalidOperationException is thrown instead of returning a result.
        Dim kotplan = mirKotList.Value.Where(Function(x) x.hauptktoplan = 1).FirstOrDefault
        If kotplan Is Nothing Then
            Throw New InvalidOperationException("Kontenplan konnte nicht gefunden werden.")
        End If

        conn.RequestAPI.PrepareRequest("kontenplandef", "mandantnr", conn.CurrMandant.mandantnr.ToString, "oidkontenplan", kotplan.oid)
        Dim mirlist = QuerryUtility.GetMirusList(Of Kontenplandef)(conn.RequestAPI)
        If mirlist.Code <> NResponseCode.DataRecived_OK Then
            Return NResult(Of NPlanNode).Pipe(mirlist, Nothing)
        End If

        ' The flat definition records are built into a node tree, and its root is returned with an
        ' empty message.
        Dim nPlanRoot = NodeTreeBuilder.CreateTree(mirlist.Value)

        Return New NResult(Of NPlanNode)(NResponseCode.DataRecived_OK, "", nPlanRoot)
    End Function

    Public Function ImportBuchung(nBuchung As NBooking) As NResult(Of Integer) Implements IQuery.ImportBuchung
        ' Without a mandant the user sees a message and Nothing is returned instead of an NResult.
        If conn.CurrMandant Is Nothing Then
            ShowMessage(NO_FIBU_MANDANT, "Fehler", MessageBoxButton.OK)
            Return Nothing
        End If

        Dim buch As Buchung = BuchungDenormalizer.Convert(nBuchung)

        ' A SenderAPI on the shared request object supplies the posting URL and a copy of the
        ' credentials. The converted booking is sent with them, and the server reply is
        ' interpreted into the result.
        Dim sender As New SenderAPI(conn.RequestAPI)
        sender.PreparePost("buchung", conn.CurrMandant.mandantnr)
        Dim url = sender.Uri.ToString
        Dim cred = sender.GetCopyOfCredentials()

        Return RegexMatcher.InterpretServerResponse(QuerryUtility.SendBuchung(buch, url, cred))
    End Function


    Public Function ImportBudget(budgets As IEnumerable(Of NBudget)) As NResult Implements IQuery.ImportBudget
        If conn.CurrMandant Is Nothing Then
            Return New NResult(NResponseCode.Data_Empty, NO_FIBU_MANDANT)
        End If

        Dim validCounter As Integer
        Dim failedCounter As Integer

        Dim allMess = New Collection(Of String)

        For Each oneBudget In budgets
            ' Each budget is converted, stamped with the current mandant number and posted in its
            ' own request.
            Dim currBudget = BudgetDenormalizer.Convert(oneBudget)
            currBudget.mandantnr = conn.CurrMandant.mandantnr

            Dim sender As New SenderAPI(conn.RequestAPI)
            sender.PreparePost("budget", conn.CurrMandant.mandantnr)
            Dim url = sender.Uri.ToString
            Dim cred = sender.GetCopyOfCredentials()

            Dim serverresp = QuerryUtility.SendBudget(currBudget, url, cred)
            ' The loop stops at the first failed post and returns that code with a message naming
            ' the account and period; budgets earlier in the sequence have already been sent by
            ' then.
            If serverresp.Code = NResponseCode.DataRecived_OK Then
                validCounter += 1
            Else
                failedCounter += 1
                Return New NResult(serverresp.Code, BasicUtility.FormatString("Budget für Konto ""{0}"" der Periode ""{1}"" konnte nicht übergeben werden.\n\nFehler: {2}", oneBudget.KontoNr, oneBudget.Periode, serverresp.Message))
            End If
        Next

        ' This is reached only when no post failed. For empty input both counters are zero, so the
        ' last branch reports PartialSuccess with the "could not be transferred" message.
        If failedCounter = 0 And validCounter > 0 Then
            Return New NResult(NResponseCode.DataRecived_OK, "Budget erfolgreich übergeben")
        ElseIf failedCounter > 0 And validCounter > 0 Then
            Return New NResult(NResponseCode.PartialSuccess, "Budget konnte nur teilweise übergeben werden")
        Else
            Return New NResult(NResponseCode.PartialSuccess, "Budget konnte nicht übergeben werden")
        End If

    End Function


    Private Function GetGenericList(Of TOrigin, TTarget, TConverter As {New, GenericConverter(Of TOrigin, TTarget)}) _
        (category As String, Optional specificParameters As Dictionary(Of String, String) = Nothing) As NResult(Of IEnumerable(Of TTarget))

        If conn.CurrMandant Is Nothing Then
            Return New NResult(Of IEnumerable(Of TTarget))(NResponseCode.Data_Empty, NO_FIBU_MANDANT, Nothing)
        ElseIf conn.CurrGjahr Is Nothing Then
            Return New NResult(Of IEnumerable(Of TTarget))(NResponseCode.Data_Empty, NO_FIBU_YEAR, Nothing)
        End If

        ' Mandant and year parameters are added first. specificParameters must not repeat
        ' mandantnr or oidjahr, because Dictionary.Add throws on a duplicate key.
        Dim paramCollection = New Dictionary(Of String, String)
        paramCollection.Add("mandantnr", conn.CurrMandant.mandantnr.ToString)
        paramCollection.Add("oidjahr", conn.CurrGjahr.oid)

        If specificParameters IsNot Nothing AndAlso specificParameters.Count > 0 Then
            For Each kvpPar In specificParameters
                paramCollection.Add(kvpPar.Key, kvpPar.Value)
            Next
        End If

        Return GetGenericListCore(Of TOrigin, TTarget, TConverter)(category, paramCollection)
    End Function

    Private Function GetGenericListCore(Of TOrigin, TTarget, TConverter As {New, GenericConverter(Of TOrigin, TTarget)}) _
           (category As String, Optional specificParameters As Dictionary(Of String, String) = Nothing) As NResult(Of IEnumerable(Of TTarget))

        Dim result As NResult(Of IEnumerable(Of TTarget))

        If conn.CurrMandant Is Nothing Then
            result = New NResult(Of IEnumerable(Of TTarget))(NResponseCode.Data_Empty, NO_FIBU_MANDANT, Nothing)
            Return result
        End If

        ' Prepares the request from the category and parameters, fetches raw records and converts
        ' them only on an OK code; Pipe carries the response code and message into the typed
        ' result.
        conn.RequestAPI.PrepareRequest(category, specificParameters)

        Dim mirlist = QuerryUtility.GetMirusList(Of TOrigin)(conn.RequestAPI)
        If mirlist.Code = NResponseCode.DataRecived_OK Then
            Dim converted = BasicUtility.ConvertAll(Of TOrigin, TTarget, TConverter)(mirlist.Value)

            result = NResult(Of IEnumerable(Of TTarget)).Pipe(mirlist, converted)
        Else
            result = NResult(Of IEnumerable(Of TTarget)).Pipe(mirlist, Nothing)
        End If

        Return result
    End Function


    Private Function GetGenericListYear(Of TOrigin, TTarget, TConverter As {New, GenericConverter(Of TOrigin, TTarget)}) _
       (category As String) As NResult(Of IEnumerable(Of TTarget))

        Dim result As NResult(Of IEnumerable(Of TTarget))

        If conn.CurrMandant Is Nothing Then
            result = New NResult(Of IEnumerable(Of TTarget))(NResponseCode.Data_Empty, NO_FIBU_MANDANT, Nothing)
            Return result
        End If

        ' Sends the year as its start year under "jahr" instead of sending the year oid under
        ' "oidjahr".
        conn.RequestAPI.PrepareRequest(category, "mandantnr", conn.CurrMandant.mandantnr.ToString, "jahr", conn.CurrGjahr.startjahr.ToString)

        Dim mirlist = QuerryUtility.GetMirusList(Of TOrigin)(conn.RequestAPI)
        If mirlist.Code = NResponseCode.DataRecived_OK Then
            Dim converted = BasicUtility.ConvertAll(Of TOrigin, TTarget, TConverter)(mirlist.Value)

            result = NResult(Of IEnumerable(Of TTarget)).Pipe(mirlist, converted)
        Else
            result = NResult(Of IEnumerable(Of TTarget)).Pipe(mirlist, Nothing)
        End If

        Return result
    End Function


End Class
