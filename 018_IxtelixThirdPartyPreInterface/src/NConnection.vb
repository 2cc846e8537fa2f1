''' <summary>
''' Describes one connection: its URI, user and password, the Fibu and Anbu client numbers and Gjahr
''' values, a flag and a NrKreis string. ConnectionNormalizer caches one of these beside its origin
''' holder. ToString renders a two-line summary with the password masked. Equals treats two
''' instances as equal only when all twelve properties match.
''' </summary>
Public Class NConnection
    Private _ConnectionUri As String
    Private _Username As String
    Private _Password As String
    Private _FibuClientNr As Integer
    Private _FibuGjahr As Integer
    ''' <summary>
    ''' GjahrFrom and GjahrTo are independent of FibuGjahr, and nothing checks that From precedes
    ''' To.
    ''' </summary>
    Private _GjahrFrom As DateTime
    Private _GjahrTo As DateTime
    Private _ConnectionDescription As String
    Private _AnbuClientNr As Integer
    Private _AnbuGjahr As Integer
    Private _verdichtet As Boolean
    Private _NrKreis As String


    Public Property ConnectionUri As String
        Get
            Return _ConnectionUri
        End Get
        Set(ByVal value As String)
            _ConnectionUri = value
        End Set
    End Property

    Public Property Username As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            _Username = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    Public Property FibuClientNr As Integer
        Get
            Return _FibuClientNr
        End Get
        Set(ByVal value As Integer)
            _FibuClientNr = value
        End Set
    End Property

    Public Property FibuGjahr As Integer
        Get
            Return _FibuGjahr
        End Get
        Set(ByVal value As Integer)
            _FibuGjahr = value
        End Set
    End Property

    Public Property GjahrFrom As Date
        Get
            Return _GjahrFrom
        End Get
        Set(ByVal value As Date)
            _GjahrFrom = value
        End Set
    End Property

    Public Property GjahrTo As Date
        Get
            Return _GjahrTo
        End Get
        Set(ByVal value As Date)
            _GjahrTo = value
        End Set
    End Property

    Public Property ConnectionDescription As String
        Get
            Return _ConnectionDescription
        End Get
        Set(ByVal value As String)
            _ConnectionDescription = value
        End Set
    End Property

    Public Property AnbuClientNr As Integer
        Get
            Return _AnbuClientNr
        End Get
        Set(ByVal value As Integer)
            _AnbuClientNr = value
        End Set
    End Property

    Public Property AnbuGjahr As Integer
        Get
            Return _AnbuGjahr
        End Get
        Set(ByVal value As Integer)
            _AnbuGjahr = value
        End Set
    End Property

    Public Property verdichtet As Boolean
        Get
            Return _verdichtet
        End Get
        Set(ByVal value As Boolean)
            _verdichtet = value
        End Set
    End Property

    Public Property NrKreis As String
        Get
            Return _NrKreis
        End Get

        Set(ByVal value As String)
            _NrKreis = value
        End Set
    End Property


    ''' <summary>
    ''' FormatString turns the "\n" marker into CRLF, so the text has two lines and ends with CRLF.
    ''' The password always shows as "****" whatever its value, while the other four values appear
    ''' as set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return BasicUtility.FormatString("NConnection:: conInfo: {0}\nUser: {1} pw: {2} clientnr: {3} gjahr: {4}", ConnectionUri, Username, "****", FibuClientNr.ToString, FibuGjahr.ToString)
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' TryCast gives Nothing for any other type or for a Nothing argument, so both cases return
        ' False.
        Dim otherConnection As NConnection = TryCast(obj, NConnection)
        If otherConnection Is Nothing Then Return False
        ' String fields use the Visual Basic = comparison, under which Nothing and an empty string
        ' count as equal. A connection with a Nothing ConnectionUri therefore equals one with "".
        If Not Me.ConnectionUri = otherConnection.ConnectionUri Then Return False
        If Not Me.Username = otherConnection.Username Then Return False
        ' The password takes part in equality, so two connections that are otherwise identical
        ' differ when only the password differs.
        If Not Me.Password = otherConnection.Password Then Return False
        If Not Me.FibuClientNr = otherConnection.FibuClientNr Then Return False
        If Not Me.FibuGjahr = otherConnection.FibuGjahr Then Return False
        ' Dates must match to the tick, time of day included.
        If Not Me.GjahrFrom = otherConnection.GjahrFrom Then Return False
        If Not Me.GjahrTo = otherConnection.GjahrTo Then Return False
        If Not Me.ConnectionDescription = otherConnection.ConnectionDescription Then Return False
        If Not Me.AnbuClientNr = otherConnection.AnbuClientNr Then Return False
        If Not Me.AnbuGjahr = otherConnection.AnbuGjahr Then Return False
        If Not Me.verdichtet = otherConnection.verdichtet Then Return False
        If Not Me.NrKreis = otherConnection.NrKreis Then Return False
        Return True
    End Function

End Class
