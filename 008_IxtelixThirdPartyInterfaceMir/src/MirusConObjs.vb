' Holds the data objects read back through a RequestAPI and the connection state built on them.
' ConnectionHolder owns one RequestAPI, lazily loads the Mandant list through
' QuerryUtility.GetMirusList, and keeps a current Mandant and Gjahr. Each Mandant in turn lazily
' loads its own Gjahr list, filtered by its mandantnr. Requests are set up with PrepareRequest,
' using the PCategory and QParam string constants, before GetMirusList reads them, so the two
' calls run in that order on the same RequestAPI. Replacing the API, or changing its URL or
' credentials, clears the loaded Mandanten and both current selections.
Imports Ixtelix.ThirdParty.PreInterface

Public Class Debitor
    Public Overrides Function ToString() As String
        Return $"Debitor:: kontoae: {kontoae}, kontokd: {kontokd}, zahlungsbed: {zahlungsbed}"
    End Function

    Private _kontoae As String
    Public Property kontoae() As String
        Get
            Return Me._kontoae
        End Get
        Set(ByVal value As String)
            Me._kontoae = value
        End Set
    End Property

    Private _kontokd As String
    Public Property kontokd() As String
        Get
            Return Me._kontokd
        End Get
        Set(ByVal value As String)
            Me._kontokd = value
        End Set
    End Property

    Private _zahlungsbed As String
    Public Property zahlungsbed() As String
        Get
            Return Me._zahlungsbed
        End Get
        Set(ByVal value As String)
            Me._zahlungsbed = value
        End Set
    End Property
End Class

''' <summary>
''' Same shape as Debitor: three string properties and a ToString of the same form.
''' </summary>
Public Class Kreditor
    Public Overrides Function ToString() As String
        Return $"Debitor:: kontoae: {kontoae}, kontokd: {kontokd}, zahlungsbed: {zahlungsbed}"
    End Function

    Private _kontoae As String
    Public Property kontoae() As String
        Get
            Return Me._kontoae
        End Get
        Set(ByVal value As String)
            Me._kontoae = value
        End Set
    End Property

    Private _kontokd As String
    Public Property kontokd() As String
        Get
            Return Me._kontokd
        End Get
        Set(ByVal value As String)
            Me._kontokd = value
        End Set
    End Property

    Private _zahlungsbed As String
    Public Property zahlungsbed() As String
        Get
            Return Me._zahlungsbed
        End Get
        Set(ByVal value As String)
            Me._zahlungsbed = value
        End Set
    End Property
End Class

''' <summary>
''' Describes a span that starts at startmonat/startjahr and runs anzahlperioden plus
''' anzahlzusatzperioden months; the two date helpers derive its bounds from these four values.
''' </summary>
Public Class Gjahr

    Private _startmonat As Integer
    Public Property startmonat() As Integer
        Get
            Return Me._startmonat
        End Get
        Set(ByVal value As Integer)
            Me._startmonat = value
        End Set
    End Property

    Private _bez As String
    Public Property bez() As String
        Get
            Return Me._bez
        End Get
        Set(ByVal value As String)
            Me._bez = value
        End Set
    End Property

    Private _anzahlzusatzperioden As Integer
    Public Property anzahlzusatzperioden() As Integer
        Get
            Return Me._anzahlzusatzperioden
        End Get
        Set(ByVal value As Integer)
            Me._anzahlzusatzperioden = value
        End Set
    End Property

    Private _anzahlperioden As Integer
    Public Property anzahlperioden() As Integer
        Get
            Return Me._anzahlperioden
        End Get
        Set(ByVal value As Integer)
            Me._anzahlperioden = value
        End Set
    End Property

    Private _oid As String
    Public Property oid() As String
        Get
            Return Me._oid
        End Get
        Set(ByVal value As String)
            Me._oid = value
        End Set
    End Property

    Private _startjahr As Integer
    Public Property startjahr() As Integer
        Get
            Return Me._startjahr
        End Get
        Set(ByVal value As Integer)
            Me._startjahr = value
        End Set
    End Property

    ''' <summary>
    ''' Always the first day of startmonat in startjahr; DateTime throws ArgumentOutOfRangeException
    ''' if startmonat is outside 1 to 12 or startjahr is outside 1 to 9999.
    ''' </summary>
    Public Function GetFromDate() As DateTime
        Return New DateTime(startjahr, startmonat, 1)
    End Function

    ''' <summary>
    ''' Each period, normal or extra, counts as one month. Adding them to the start gives the first
    ''' day after the span, and stepping back one day gives its last day. For example, with
    ''' startmonat 4, 12 periods and 1 extra, the start is the 1st of month 4, thirteen months later
    ''' is the 1st of month 5 of the next year, and the result is the 30th of month 4 of that next
    ''' year.
    ''' </summary>
    Public Function GetToDate() As DateTime
        Dim dt = GetFromDate()
        dt = dt.AddMonths(anzahlperioden + anzahlzusatzperioden)
        dt = dt.AddDays(-1)
        Return dt
    End Function

    ''' <summary>
    ''' bez and the opening parenthesis are added only when bez has non-whitespace text; both dates
    ''' use the current culture's short date format.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder
        If Not String.IsNullOrWhiteSpace(bez) Then
            sb.Append(bez)
        End If
        If sb.Length > 0 Then sb.Append(" (")
        sb.Append(GetFromDate.ToShortDateString)
        sb.Append(" - ")
        sb.Append(GetToDate.ToShortDateString)
        sb.Append(")")

        sb.Append(", Oid: ")
        sb.Append(oid)

        Return sb.ToString
    End Function
End Class

''' <summary>
''' sollbetrag and habenbetrag are kept as strings, so any numeric parsing happens wherever they are
''' read.
''' </summary>
Public Class Konto
    Private _kontonr As String
    Public Property kontonr() As String
        Get
            Return Me._kontonr
        End Get
        Set(ByVal value As String)
            Me._kontonr = value
        End Set
    End Property

    Private _zuordnung As Integer
    Public Property zuordnung() As Integer
        Get
            Return Me._zuordnung
        End Get
        Set(ByVal value As Integer)
            Me._zuordnung = value
        End Set
    End Property

    Private _steuercode As String
    Public Property steuercode() As String
        Get
            Return Me._steuercode
        End Get
        Set(ByVal value As String)
            Me._steuercode = value
        End Set
    End Property

    Private _bez As String
    Public Property bez() As String
        Get
            Return Me._bez
        End Get
        Set(ByVal value As String)
            Me._bez = value
        End Set
    End Property

    Private _fwcode As String
    Public Property fwcode() As String
        Get
            Return Me._fwcode
        End Get
        Set(ByVal value As String)
            Me._fwcode = value
        End Set
    End Property

    Private _kostenstellenr As String
    Public Property kostenstellenr() As String
        Get
            Return Me._kostenstellenr
        End Get
        Set(ByVal value As String)
            Me._kostenstellenr = value
        End Set
    End Property

    Private _sollbetrag As String
    Public Property sollbetrag() As String
        Get
            Return Me._sollbetrag
        End Get
        Set(ByVal value As String)
            Me._sollbetrag = value
        End Set
    End Property

    Private _habenbetrag As String
    Public Property habenbetrag() As String
        Get
            Return Me._habenbetrag
        End Get
        Set(ByVal value As String)
            Me._habenbetrag = value
        End Set
    End Property

    Private _oid As String
    Public Property oid() As String
        Get
            Return Me._oid
        End Get
        Set(ByVal value As String)
            Me._oid = value
        End Set
    End Property

    Private _kostenschemabez As String
    Public Property kostenschemabez() As String
        Get
            Return Me._kostenschemabez
        End Get
        Set(ByVal value As String)
            Me._kostenschemabez = value
        End Set
    End Property
    ''' <summary>
    ''' Only kontonr and bez are shown; the other eight properties are left out.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"Konto:: kontonr: {kontonr}, bez: {bez}"
    End Function
End Class

Public Class Kostenstelle
    Private _bez As String
    Public Property bez() As String
        Get
            Return Me._bez
        End Get
        Set(ByVal value As String)
            Me._bez = value
        End Set
    End Property

    Private _kostenstellenr As String
    Public Property kostenstellenr() As String
        Get
            Return Me._kostenstellenr
        End Get
        Set(ByVal value As String)
            Me._kostenstellenr = value
        End Set
    End Property
End Class

Public Class Mandant

    Private _mandantnr As Integer
    Public Property mandantnr() As Integer
        Get
            Return Me._mandantnr
        End Get
        Set(ByVal value As Integer)
            Me._mandantnr = value
        End Set
    End Property

    Private _name As String
    Public Property name() As String
        Get
            Return Me._name
        End Get
        Set(ByVal value As String)
            Me._name = value
        End Set
    End Property

    Private _request As RequestAPI

    ''' <summary>
    ''' Constructing a Mandant reads MirusClassFactory.ConnectionInstance, so that instance must be
    ''' available before any Mandant is created.
    ''' </summary>
    Public Sub New()
        _request = MirusClassFactory.ConnectionInstance.RequestAPI
    End Sub

    Private _gJahrList As IEnumerable(Of Gjahr)
    Public ReadOnly Property GJahrList As IEnumerable(Of Gjahr)
        Get
            ' A failed load leaves the field Nothing, so the getter returns Nothing and the next
            ' read tries the query again.
            If _gJahrList Is Nothing Then
                SetGjahrList()
            End If
            Return _gJahrList
        End Get
    End Property

    Private _oidDictionary As Dictionary(Of String, String)
    Public ReadOnly Property OidDictionary As Dictionary(Of String, String)
        Get
            ' Built once from GJahrList, mapping each Gjahr's bez to its oid. Once built it is
            ' never rebuilt, even if the Gjahr list is later reloaded through SetGjahrList.
            If _oidDictionary Is Nothing Then
                SetOidDictionary()
            End If
            Return _oidDictionary
        End Get
    End Property

    ''' <summary>
    ''' Runs the same query as the private overload, but on the caller's RequestAPI. The result is
    ''' also stored in the cached list. A failed validation clears that cache and returns Nothing,
    ''' so GJahrList will reload on its next read.
    ''' </summary>
    Public Function SetGjahrList(request As RequestAPI) As IEnumerable(Of Gjahr)
        ' Sets up the Gjahr category filtered by this Mandant's number; this must come before
        ' GetMirusList, which reads the prepared request.
        request.PrepareRequest(PCategory.Gjahr, QParam.Mandantnr, _mandantnr.ToString, Nothing, Nothing)
        Dim result = QuerryUtility.GetMirusList(Of Gjahr)(request)
        If Not result.ValidateResult(False, "Verbindungsfehler") Then
            _gJahrList = Nothing
            Return Nothing
        End If

        _gJahrList = result.Value
        Return _gJahrList
    End Function

    Private Sub SetGjahrList()
        ' Takes the RequestAPI from the shared ConnectionInstance at call time, not the one
        ' captured by the constructor.
        Dim conn = MirusClassFactory.ConnectionInstance
        conn.RequestAPI.PrepareRequest(PCategory.Gjahr, QParam.Mandantnr, _mandantnr.ToString, Nothing, Nothing)
        Dim result = QuerryUtility.GetMirusList(Of Gjahr)(conn.RequestAPI)
        If Not result.ValidateResult(False, "Verbindungsfehler") Then
            _gJahrList = Nothing
            Return
        End If

        _gJahrList = result.Value


    End Sub

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException when two Gjahr share a bez and ArgumentNullException
    ''' when a bez is Nothing. If GJahrList is Nothing, the loop throws NullReferenceException. In
    ''' each of these cases _oidDictionary stays Nothing, so the next read tries again.
    ''' </summary>
    Private Sub SetOidDictionary()
        Dim dict As New Dictionary(Of String, String)
        For Each xgj In GJahrList
            dict.Add(xgj.bez, xgj.oid)
        Next
        _oidDictionary = dict

    End Sub

    Public Overrides Function ToString() As String
        Return $"Mandant:: name: {name}, nr: {mandantnr}"
    End Function

End Class

'Class that 3rd parties should inherit
'Old Version (With parameterless API)
Public Class ConnectionHolder
    'This is just the first call that creates the api (default: uses parameterless ApiValues f must constuct Values manually)
    Private _requestAPI As RequestAPI
    Public Property RequestAPI() As RequestAPI
        Get
            ' The API is created on first use from ApiValues.Empty, and its values must then be
            ' filled in on it. Both events go to OnConnectionChanged, so cached data is cleared
            ' whenever the URL or credentials change.
            If _requestAPI Is Nothing Then
                _requestAPI = MirusClassFactory.CreateRequestAPI(ApiValues.Empty)
                AddHandler _requestAPI.ConnectionUrlChanged, AddressOf OnConnectionChanged
                AddHandler _requestAPI.CredentialsChanged, AddressOf OnConnectionChanged
            End If
            Return _requestAPI
        End Get
        Set(ByVal value As RequestAPI)
            ' Detaches from the previous API first so its events no longer clear this holder's
            ' data. It then attaches to the new API and clears everything loaded through the old
            ' one.
            If _requestAPI IsNot Nothing Then
                RemoveHandler _requestAPI.ConnectionUrlChanged, AddressOf OnConnectionChanged
                RemoveHandler _requestAPI.CredentialsChanged, AddressOf OnConnectionChanged
            End If
            _requestAPI = value
            AddHandler _requestAPI.ConnectionUrlChanged, AddressOf OnConnectionChanged
            AddHandler _requestAPI.CredentialsChanged, AddressOf OnConnectionChanged
            ResetLoadedData()
        End Set
    End Property

    ''' <summary>
    ''' Loads Mandanten if not Set, does nothing if Mandatnen are Set
    ''' You can use this to load them on first use, for IOC you would use set
    ''' </summary>
    Private _mandanten As IEnumerable(Of Mandant)
    Public Property Mandanten() As IEnumerable(Of Mandant)
        Get
            ' A failed load leaves _mandanten Nothing, so callers must handle Nothing, and the
            ' next read retries.
            If _mandanten Is Nothing Then
                LoadMandanten()
            End If
            Return _mandanten
        End Get
        Set(ByVal value As IEnumerable(Of Mandant))
            _mandanten = value
        End Set
    End Property


    ''' <summary>
    ''' When Changing the CurrMandant it automatically resets the CurrGjahr
    ''' </summary>
    Private _currMandant As Mandant
    Public Property CurrMandant() As Mandant
        Get
            Return _currMandant
        End Get
        Set(ByVal value As Mandant)
            ' Assigning the same Mandant again still clears CurrGjahr.
            _currMandant = value
            'Resets Sub Property
            _currGjahr = Nothing
        End Set
    End Property

    ''' <summary>
    ''' After Setting the CurrMandant the underlying Property has to be Set manually
    ''' </summary>
    Private _currGjahr As Gjahr
    Public Property CurrGjahr() As Gjahr
        Get
            Return _currGjahr
        End Get
        Set(ByVal value As Gjahr)
            ' Nothing checks that the assigned Gjahr comes from CurrMandant's GJahrList.
            _currGjahr = value
        End Set
    End Property


    Private _nrKreis As String
    Public Property NrKreis() As String
        Get
            Return Me._nrKreis
        End Get
        Set(ByVal value As String)
            Me._nrKreis = value
        End Set
    End Property

    ''' <summary>
    ''' for Querry Functions to be able to be called
    ''' </summary>
    Public Function IsReadyToQuery() As Boolean
        ' Only CurrGjahr is checked. Every CurrMandant assignment and every reset clears it, so it
        ' stays Nothing until a Gjahr is assigned after the last such change.
        Return _currGjahr IsNot Nothing
    End Function

    Private Sub LoadMandanten()
        ' Goes through the RequestAPI property, so with no API yet this first creates one from
        ' ApiValues.Empty; the Mandant category is requested with "0" as the mandantnr value.
        RequestAPI.PrepareRequest(PCategory.Mandant, QParam.Mandantnr, "0", Nothing, Nothing)
        Dim result = QuerryUtility.GetMirusList(Of Mandant)(RequestAPI)
        If Not result.ValidateResult(False, "Verbindungsfehler") Then
            _mandanten = Nothing
            Return
        End If
        _mandanten = result.Value
    End Sub

    ''' <summary>
    ''' Called from both the RequestAPI setter and OnConnectionChanged; clearing _mandanten makes
    ''' the next Mandanten read query the current connection.
    ''' </summary>
    Private Sub ResetLoadedData()
        _mandanten = Nothing
        _currMandant = Nothing
        _currGjahr = Nothing
    End Sub
    ''' <summary>
    ''' Loads Mandanten, overwrites any values already set
    ''' </summary>
    Protected Friend Function ReloadMandanten() As IEnumerable(Of Mandant)
        ' Unlike the Mandanten getter, this queries even when a list is already set, and on
        ' failure replaces that list with Nothing.
        LoadMandanten()
        Return _mandanten
    End Function
    Protected Function GetMandant(mandantNr As Integer) As Mandant
        ' First throws InvalidOperationException when no Mandant has that number. Reading
        ' Mandanten may trigger a load, and if that leaves Nothing, Where throws
        ' ArgumentNullException.
        Return Mandanten.Where(Function(man) man.mandantnr = mandantNr).First
    End Function

    Protected Function GetGjahr(startjahr As Integer) As Gjahr
        ' CurrMandant must be set. This uses its lazily loaded GJahrList and throws
        ' InvalidOperationException when no Gjahr starts in that year.
        Return CurrMandant.GJahrList.Where(Function(gj) gj.startjahr = startjahr).First
    End Function

    Public Overrides Function ToString() As String
        ' Reading RequestAPI.Url goes through the property getter, so this creates the API if none
        ' exists yet.
        Return BasicUtility.FormatString("ConnHolder:: mandanten: {1} curMan: {2} curGjahr: {3} \nparamlessApi: {0}", RequestAPI.Url, _mandanten, _currMandant, _currGjahr)
    End Function

    Private Sub OnConnectionChanged()
        ResetLoadedData()
    End Sub

End Class

Public Class PCategory
#Region "Generated"
    Public Const Mandant As String = "mandant"
    Public Const Gjahr As String = "gjahr"
    Public Const NrKreis As String = "nrkreis"
    Public Const Periode As String = "periode"
    Public Const Konto As String = "konto"
    Public Const Kostenstelle As String = "kostenstelle"
    Public Const Kontenplan As String = "kontenplan"
    Public Const Kontenplandef As String = "kontenplandef"
    Public Const Buchung As String = "buchung"
    Public Const GetDelBuch As String = "getdelbuch"
    Public Const Budget As String = "budget"
    Public Const Adresse As String = "adresse"
#End Region
    ''' <summary>
    ''' Categories holds the value of each of the twelve category constants plus PlaceHolder, in its
    ''' own order.
    ''' </summary>
    Public Const PlaceHolder As String = "{}"
    Private Shared ReadOnly _Categories() As String = {"konto",
    "mandant",
    "adresse",
    "buchung",
    "gjahr",
    "nrkreis",
    "kostenstelle",
    "kontenplan",
    "kontenplandef",
    "{}",
    "budget",
    "periode",
    "getdelbuch"
}
    ''' <summary>
    ''' The private constructor prevents instances; the type is used only through its shared
    ''' members.
    ''' </summary>
    Private Sub New()

    End Sub
    ''' <summary>
    ''' Returns the same shared array on each call, so an element written by one caller is seen by
    ''' every other.
    ''' </summary>
    Public Shared ReadOnly Property Categories As String()
        Get
            Return _Categories
        End Get
    End Property
End Class

''' <summary>
''' Holds the query parameter names passed as the second argument of PrepareRequest. It is
''' NotInheritable with a private constructor, so only its constants are used.
''' </summary>
Public NotInheritable Class QParam
#Region "Generated"
    Public Const Mandantnr As String = "mandantnr"
    Public Const Oidjahr As String = "oidjahr"
    Public Const Oidkontenplan As String = "oidkontenplan"
    Public Const Jahr As String = "jahr"
    Public Const ObjectAsResponse As String = "objectasresponse"
    Public Const NurErfolg As String = "nurerfolg"
    Public Const ModDatumVon As String = "moddatumvon"
    Public Const ModDatumBis As String = "moddatumbis"

    Private Sub New()

    End Sub
#End Region
End Class
