''' <summary>
''' Data holder for one position of a booking, the item type of NBooking.Positionen. Every property
''' is a plain get/set with no validation. Unset Guid members read as Guid.Empty, and strings read
''' as Nothing.
''' </summary>
Public Class NBookPosition

    Private _Oid As Guid
    Private _Pos As Integer
    Private _Beschreibung As String
    Private _Betrag As Double
    Private _KontoNr As String
    ''' <summary>
    ''' An Integer with no range check, so any value a source supplies is accepted.
    ''' </summary>
    Private _Sollhaben As Integer
    Private _OidCostCenter As Guid
    ''' <summary>
    ''' The single cost center reference here (Oid and number) is kept apart from KostenSchemas, and
    ''' nothing in this class keeps them consistent.
    ''' </summary>
    Private _CostCenterNr As String
    Private _OidCostShema As Guid
    Private _KostenSchemas As IEnumerable(Of NKostenschema)

    Public Property Oid As Guid
        Get
            Return _Oid
        End Get
        Set(ByVal value As Guid)
            _Oid = value
        End Set
    End Property

    Public Property Pos As Integer
        Get
            Return _Pos
        End Get
        Set(ByVal value As Integer)
            _Pos = value
        End Set
    End Property

    Public Property Beschreibung As String
        Get
            Return _Beschreibung
        End Get
        Set(ByVal value As String)
            _Beschreibung = value
        End Set
    End Property

    Public Property Betrag As Double
        Get
            Return _Betrag
        End Get
        Set(ByVal value As Double)
            _Betrag = value
        End Set
    End Property

    Public Property KontoNr As String
        Get
            Return _KontoNr
        End Get
        Set(ByVal value As String)
            _KontoNr = value
        End Set
    End Property

    Public Property Sollhaben As Integer
        Get
            Return _Sollhaben
        End Get
        Set(ByVal value As Integer)
            _Sollhaben = value
        End Set
    End Property

    Public Property OidCostCenter As Guid
        Get
            Return _OidCostCenter
        End Get
        Set(ByVal value As Guid)
            _OidCostCenter = value
        End Set
    End Property

    Public Property CostCenterNr As String
        Get
            Return _CostCenterNr
        End Get
        Set(ByVal value As String)
            _CostCenterNr = value
        End Set
    End Property


    Public Property OidCostShema As Guid
        Get
            Return _OidCostShema
        End Get
        Set(ByVal value As Guid)
            _OidCostShema = value
        End Set
    End Property


    ''' <summary>
    ''' Keeps the sequence it is given, so a deferred query is run again by each reader. It reads
    ''' Nothing until assigned.
    ''' </summary>
    Public Property KostenSchemas As IEnumerable(Of NKostenschema)
        Get
            Return _KostenSchemas
        End Get
        Set(ByVal value As IEnumerable(Of NKostenschema))
            _KostenSchemas = value
        End Set
    End Property
End Class
