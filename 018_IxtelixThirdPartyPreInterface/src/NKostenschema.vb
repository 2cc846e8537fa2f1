''' <summary>
''' One entry of NBookPosition.KostenSchemas, holding a cost center reference with Prozent, Betrag
''' and FwBetrag stored side by side. None of these is computed from another, so setting Prozent to
''' 50 leaves Betrag unchanged. Nothing checks the entries of one position against each other or
''' against that position's Betrag.
''' </summary>
Public Class NKostenschema

    Private _OidCostCenter As Guid
    Private _CostCenterNr As String
    Private _Prozent As Double
    Private _Betrag As Double
    Private _FwBetrag As Double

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

    Public Property Prozent As Double
        Get
            Return _Prozent
        End Get
        Set(ByVal value As Double)
            _Prozent = value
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

    Public Property FwBetrag As Double
        Get
            Return _FwBetrag
        End Get
        Set(ByVal value As Double)
            _FwBetrag = value
        End Set
    End Property
End Class
