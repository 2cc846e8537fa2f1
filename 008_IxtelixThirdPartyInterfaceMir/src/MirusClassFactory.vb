' Supplies the shared connection object and the setup dialogs behind it. MirusClassFactory is a
' static holder: it creates the shared ConnectionSetter on first access and builds RequestAPI
' objects preset with one test endpoint and one of three credential pairs. ConnectionSetter opens
' WPF dialogs: one for the base URL through MirusUrlViewModel, and one with
' MirusConnectionControl. When the second dialog throws, it offers the first and then retries.
' Address is a serializable set of properties whose ToString lists every value line by line.
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports Ixtelix.ThirdParty.PreInterface

Public Class MirusClassFactory
    ''' <summary>
    ''' These credential pairs are read by CreateRequestAPI, and each Test_ value of ApiValues picks
    ''' one pair.
    ''' </summary>
    Public Const USER_IXTELIX As String = "serviceuser"
    Public Const PASSWORD_IXTELIX As String = "<password>"
    Public Const USER_MORI As String = "testuser1"
    Public Const PASSWORD_MORI As String = "<password>"
    Public Const USER_DENISSOV As String = "testuser2"
    Public Const PASSWORD_DENISSOV As String = "<password>"

    ''' <summary>
    ''' Backing field of ConnectionInstance. It is Nothing until the first get, and again whenever a
    ''' caller assigns Nothing through the setter.
    ''' </summary>
    Private Shared _instance As ConnectionSetter

    ''' <summary>
    ''' The constructor is private, so the class is reached through its shared members and cannot be
    ''' created from outside.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Lazy shared accessor: the first get creates a ConnectionSetter, and later gets return that
    ''' same object until the setter replaces it.
    ''' </summary>
    Public Shared Property ConnectionInstance() As ConnectionSetter
        Get
            If (_instance Is Nothing) Then
                _instance = New ConnectionSetter()
            End If
            Return _instance
        End Get
        Set(value As ConnectionSetter)
            ' Assigning Nothing makes the next get create a fresh ConnectionSetter. Assigning a
            ' subclass lets overridden members such as SetupMirusManGjahr take effect.
            _instance = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a new RequestAPI on each call. The three Test_ values share the endpoint from
    ''' SetTestValues and differ only in the pair passed to SetCredentials.
    ''' </summary>
    Public Shared Function CreateRequestAPI(values As ApiValues) As RequestAPI
        Dim API = New RequestAPI()
        Select Case values
            Case ApiValues.Test_Basis
                SetTestValues(API)
                API.SetCredentials(USER_IXTELIX, PASSWORD_IXTELIX)
            Case ApiValues.Test_mori
                SetTestValues(API)
                API.SetCredentials(USER_MORI, PASSWORD_MORI)
            Case ApiValues.Test_denissov
                SetTestValues(API)
                API.SetCredentials(USER_DENISSOV, PASSWORD_DENISSOV)
            ' Empty, like any value without a Case, returns the RequestAPI as its constructor left
            ' it, with no endpoint or credentials set here.
            Case ApiValues.Empty
        End Select
        Return API
    End Function

    ''' <summary>
    ''' Fills in the scheme, host, port and the three path pieces, with PathCategory starting as
    ''' konto. PathBeginning ends in a slash and the other two pieces carry none;
    ''' SenderAPI.BuildPath joins such pieces directly.
    ''' </summary>
    Private Shared Sub SetTestValues(ByRef api As RequestAPI)
        With api
            .Scheme = "http"
            .Host = "fibu-service.example"
            .Port = 8080
            .PathBeginning = "servoy-service/rest_ws/fibuWebservices/"
            .PathCategory = "konto"
            .PathEnding = "_rest"
        End With
    End Sub
End Class

''' <summary>
''' Adds two modal WPF setup dialogs to ConnectionHolder. Both dialogs share one title, size and
''' resize mode.
''' </summary>
Public Class ConnectionSetter
    Inherits ConnectionHolder

    ''' <summary>
    ''' UI texts: the title shared by both windows, and the question and caption of the warning that
    ''' SetupMirusManGjahr shows after an exception.
    ''' </summary>
    Private Const CONFIG_TITLE As String = "Mirusverbindung konfigurieren"
    Private Const ERROR_MESSAGE As String = "Wollen Sie die Verbindung jetzt konfigurieren?"
    Private Const ERROR_TITLE As String = "Verbindungsfehler"
    ''' <summary>
    ''' Each dialog has its own field, so both windows are tracked separately. They are typed Object,
    ''' so that the class also loads where WPF is missing (Mono).
    ''' </summary>
    Private _setupBase As Object
    Private _setupWin As Object

    ''' <summary>
    ''' Opens the base connection dialog modally. Its view model is handed this ConnectionSetter.
    ''' </summary>
    Public Sub SetupMirusBaseConnection()
        Dim win As System.Windows.Window = BasicUtility.GetSingeltonWindow(_setupBase, CONFIG_TITLE, 350, 450, System.Windows.ResizeMode.CanResize)
        ' If GetSingeltonWindow returns Nothing, the call ends without showing a dialog or
        ' changing the cursor.
        If win Is Nothing Then Exit Sub
        ' The wait cursor is set before the content and view model are built, and the Loaded
        ' handler clears it once the window has loaded.
        Windows.Tools.UIHelper.SetWaitCursor()
        ' Clearing _setupBase on close means the next call passes an empty field to
        ' GetSingeltonWindow.
        AddHandler win.Closed, Sub()
                                          _setupBase = Nothing
                                      End Sub
        AddHandler win.Loaded, Sub() Windows.Tools.UIHelper.RemoveWaitCursor()
        win.Content = New MirusUrlControl()
        win.DataContext = New MirusUrlViewModel(Me)
        ' ShowDialog blocks until the window closes, and its result is ignored here, unlike in
        ' SetupMirusManGjahr.
        win.ShowDialog()
    End Sub

    ''' <summary>
    ''' Returns True only when the dialog closes with a True result. It returns False when Mandanten
    ''' is Nothing, when no window is obtained, or when the user declines the retry after an
    ''' exception.
    ''' </summary>
    Public Overridable Function SetupMirusManGjahr() As Boolean
        Try
            If Mandanten Is Nothing Then
                Return False
            End If
            Dim win As System.Windows.Window = BasicUtility.GetSingeltonWindow(_setupWin, CONFIG_TITLE, 350, 450, System.Windows.ResizeMode.CanResize)
            If win Is Nothing Then Return False
            Windows.Tools.UIHelper.SetWaitCursor()
            AddHandler win.Closed, Sub()
                                             _setupWin = Nothing
                                         End Sub
            AddHandler win.Loaded, Sub() Windows.Tools.UIHelper.RemoveWaitCursor()
            win.Content = New MirusConnectionControl()
            ' ShowDialog returns a nullable Boolean, and GetValueOrDefault turns a Nothing result
            ' into False.
            Return win.ShowDialog().GetValueOrDefault()
        Catch ex As Exception
            ' Any exception in the Try block, including one from reading Mandanten, shows its
            ' message followed by the question. Yes runs the base setup and then retries; No
            ' returns False.
            If (System.Windows.MessageBox.Show($"{ex.Message}{vbCrLf}{vbCrLf}{ERROR_MESSAGE}", ERROR_TITLE, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Warning) = System.Windows.MessageBoxResult.Yes) Then
                SetupMirusBaseConnection()
                ' The retry calls the overridable method again, so an override also runs. Each
                ' further exception asks again, and the recursion continues for as long as the
                ' user keeps answering Yes.
                Return SetupMirusManGjahr()
            Else
                Return False
            End If
        End Try
    End Function
End Class

''' <summary>
''' With Serializable, the private backing fields form the serialized state. Binary serialization
''' also needs the Debitor and Kreditor values, when set, to be serializable.
''' </summary>
<System.Serializable()>
Public Class Address
    Private _tel1 As String
    Public Property tel1() As String
        Get
            Return _tel1
        End Get
        Set(value As String)
            _tel1 = value
        End Set
    End Property

    ''' <summary>
    ''' rechnungsadresse is the only Integer among these properties, so it defaults to 0 rather than
    ''' Nothing.
    ''' </summary>
    Private _rechnungsadresse As Integer
    Public Property rechnungsadresse() As Integer
        Get
            Return _rechnungsadresse
        End Get
        Set(value As Integer)
            _rechnungsadresse = value
        End Set
    End Property

    Private _tel2 As String
    Public Property tel2() As String
        Get
            Return _tel2
        End Get
        Set(value As String)
            _tel2 = value
        End Set
    End Property

    Private _unserekdnr As String
    Public Property unserekdnr() As String
        Get
            Return _unserekdnr
        End Get
        Set(value As String)
            _unserekdnr = value
        End Set
    End Property

    Private _mwstnr As String
    Public Property mwstnr() As String
        Get
            Return _mwstnr
        End Get
        Set(value As String)
            _mwstnr = value
        End Set
    End Property

    Private _uuid As String
    Public Property uuid() As String
        Get
            Return _uuid
        End Get
        Set(value As String)
            _uuid = value
        End Set
    End Property

    Private _debitor As Debitor
    Public Property debitor() As Debitor
        Get
            Return _debitor
        End Get
        Set(value As Debitor)
            _debitor = value
        End Set
    End Property

    Private _sprachcode As String
    Public Property sprachcode() As String
        Get
            Return _sprachcode
        End Get
        Set(value As String)
            _sprachcode = value
        End Set
    End Property

    Private _klnr As String
    Public Property klnr() As String
        Get
            Return _klnr
        End Get
        Set(value As String)
            _klnr = value
        End Set
    End Property

    Private _zusatz As String
    Public Property zusatz() As String
        Get
            Return _zusatz
        End Get
        Set(value As String)
            _zusatz = value
        End Set
    End Property

    Private _fax As String
    Public Property fax() As String
        Get
            Return _fax
        End Get
        Set(value As String)
            _fax = value
        End Set
    End Property

    Private _email As String
    Public Property email() As String
        Get
            Return _email
        End Get
        Set(value As String)
            _email = value
        End Set
    End Property

    Private _zweck As String
    Public Property zweck() As String
        Get
            Return _zweck
        End Get
        Set(value As String)
            _zweck = value
        End Set
    End Property

    Private _kreditor As Kreditor
    Public Property kreditor() As Kreditor
        Get
            Return _kreditor
        End Get
        Set(value As Kreditor)
            _kreditor = value
        End Set
    End Property

    Private _strasse As String
    Public Property strasse() As String
        Get
            Return _strasse
        End Get
        Set(value As String)
            _strasse = value
        End Set
    End Property

    Private _vorname As String
    Public Property vorname() As String
        Get
            Return _vorname
        End Get
        Set(value As String)
            _vorname = value
        End Set
    End Property

    Private _anrede As String
    Public Property anrede() As String
        Get
            Return _anrede
        End Get
        Set(value As String)
            _anrede = value
        End Set
    End Property

    Private _firma As String
    Public Property firma() As String
        Get
            Return _firma
        End Get
        Set(value As String)
            _firma = value
        End Set
    End Property

    Private _telprivat As String
    Public Property telprivat() As String
        Get
            Return _telprivat
        End Get
        Set(value As String)
            _telprivat = value
        End Set
    End Property

    Private _ort As String
    Public Property ort() As String
        Get
            Return _ort
        End Get
        Set(value As String)
            _ort = value
        End Set
    End Property


    Private _personnr As String
    Public Property personnr() As String
        Get
            Return _personnr
        End Get
        Set(value As String)
            _personnr = value
        End Set
    End Property
    Private _briefanrede As String
    Public Property briefanrede() As String
        Get
            Return _briefanrede
        End Get
        Set(value As String)
            _briefanrede = value
        End Set
    End Property
    Private _name As String
    Public Property name() As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property
    Private _lcode As String
    Public Property lcode() As String
        Get
            Return _lcode
        End Get
        Set(value As String)
            _lcode = value
        End Set
    End Property
    Private _telmobile As String
    Public Property telmobile() As String
        Get
            Return _telmobile
        End Get
        Set(value As String)
            _telmobile = value
        End Set
    End Property
    Private _homepage As String
    Public Property homepage() As String
        Get
            Return _homepage
        End Get
        Set(value As String)
            _homepage = value
        End Set
    End Property
    Private _plz As String
    Public Property plz() As String
        Get
            Return _plz
        End Get
        Set(value As String)
            _plz = value
        End Set
    End Property

    ''' <summary>
    ''' Builds one CRLF-terminated line per property in declaration order, such as "The plz property
    ''' is: " followed by the value. A Nothing string prints as an empty value, and debitor and
    ''' kreditor are formatted by their own ToString.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder

        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "tel1", tel1))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "rechnungsadresse", rechnungsadresse))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "tel2", tel2))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "unserekdnr", unserekdnr))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "mwstnr", mwstnr))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "uuid", uuid))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "debitor", debitor))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "sprachcode", sprachcode))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "klnr", klnr))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "zusatz", zusatz))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "fax", fax))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "email", email))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "zweck", zweck))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "kreditor", kreditor))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "strasse", strasse))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "vorname", vorname))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "anrede", anrede))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "firma", firma))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "telprivat", telprivat))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "ort", ort))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "personnr", personnr))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "briefanrede", briefanrede))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "name", name))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "lcode", lcode))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "telmobile", telmobile))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "homepage", homepage))
        sb.Append(String.Format("The {0} property is: {1}" & vbCrLf, "plz", plz))

        Return sb.ToString()
    End Function
End Class
