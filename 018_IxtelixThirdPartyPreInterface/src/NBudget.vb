''' <summary>
''' NBudget
''' </summary>
Public Class NBudget

    ''' <summary>
    ''' NBudget.Betrag
    ''' </summary>
    Private _Betrag As Double
    ''' <summary>
    ''' A Guid and a text form are both kept for the period and for the account. No member ties
    ''' OidPeriode to Periode, or OidKonto to KontoNr.
    ''' </summary>
    Private _OidPeriode As Guid
    Private _OidKonto As Guid
    Private _KontoNr As String
    Private _Periode As String
    ''' <summary>
    ''' NBudget.Betrag
    ''' </summary>
    Public Property Betrag As Double
        Get
            Return _Betrag
        End Get
        Set(ByVal value As Double)
            _Betrag = value
        End Set
    End Property

    ''' <summary>
    ''' NBudget.OidPeriode
    ''' </summary>
    Public Property OidPeriode As Guid
        Get
            Return _OidPeriode
        End Get
        Set(ByVal value As Guid)
            _OidPeriode = value
        End Set
    End Property

    ''' <summary>
    ''' NBudget.OidKonto
    ''' </summary>
    Public Property OidKonto As Guid
        Get
            Return _OidKonto
        End Get
        Set(ByVal value As Guid)
            _OidKonto = value
        End Set
    End Property

    ''' <summary>
    ''' NBudget.KontoNr
    ''' </summary>
    Public Property KontoNr As String
        Get
            Return _KontoNr
        End Get
        Set(ByVal value As String)
            _KontoNr = value
        End Set
    End Property

    ''' <summary>
    ''' NBudget.Periode
    ''' </summary>
    Public Property Periode As String
        Get
            Return _Periode
        End Get
        Set(ByVal value As String)
            _Periode = value
        End Set
    End Property

    ''' <summary>
    ''' Builds "KontoNr - Periode - Betrag", with Betrag in N2 format using the current culture. For
    ''' example, KontoNr "4000", Periode "P1" and Betrag 1234.5 give "4000 - P1 - 1,234.50" under an
    ''' English culture. A Nothing KontoNr or Periode appends nothing and leaves just the
    ''' separators.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As New Text.StringBuilder
        s.Append(KontoNr)
        s.Append(" - ")
        s.Append(Periode)
        s.Append(" - ")
        s.Append(Betrag.ToString("N2"))
        Return s.ToString
    End Function
End Class
