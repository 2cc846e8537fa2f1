''' <summary>
''' Header of a booking: identifiers, dates, last-edit information, Oid references and the
''' NBookPosition items in Positionen, plus auto-properties for VAT and payment data. Nothing here
''' computes or checks one field from another.
''' </summary>
Public Class NBooking

    Private _Oid As Guid
    Private _BelegNr As String
    ''' <summary>
    ''' BelegNr and BelegId are stored independently; neither is derived from the other.
    ''' </summary>
    Private _BelegId As Integer
    Private _Datum As Date
    ''' <summary>
    ''' Declared DateTime while the property is Date; in Visual Basic these are the same type, so
    ''' nothing is lost.
    ''' </summary>
    Private _DateEdited As DateTime
    Private _UserEdited As String
    ''' <summary>
    ''' An Integer code with no range check.
    ''' </summary>
    Private _Buchungsart As Integer
    Private _OidPeriode As Guid
    Private _OidnrKreis As Guid
    Private _Positionen As IEnumerable(Of NBookPosition)

    Public Property Oid As Guid
        Get
            Return _Oid
        End Get
        Set(ByVal value As Guid)
            _Oid = value
        End Set
    End Property

    Public Property BelegNr As String
        Get
            Return _BelegNr
        End Get
        Set(ByVal value As String)
            _BelegNr = value
        End Set
    End Property

    Public Property BelegId As Integer
        Get
            Return _BelegId
        End Get
        Set(ByVal value As Integer)
            _BelegId = value
        End Set
    End Property

    Public Property Datum As Date
        Get
            Return _Datum
        End Get
        Set(ByVal value As Date)
            _Datum = value
        End Set
    End Property

    Public Property DateEdited As Date
        Get
            Return _DateEdited
        End Get
        Set(ByVal value As Date)
            _DateEdited = value
        End Set
    End Property

    Public Property UserEdited As String
        Get
            Return _UserEdited
        End Get
        Set(ByVal value As String)
            _UserEdited = value
        End Set
    End Property

    Public Property Buchungsart As Integer
        Get
            Return _Buchungsart
        End Get
        Set(ByVal value As Integer)
            _Buchungsart = value
        End Set
    End Property

    Public Property OidPeriode As Guid
        Get
            Return _OidPeriode
        End Get
        Set(ByVal value As Guid)
            _OidPeriode = value
        End Set
    End Property

    Public Property OidnrKreis As Guid
        Get
            Return _OidnrKreis
        End Get
        Set(ByVal value As Guid)
            _OidnrKreis = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until assigned, so readers should expect that as well as an empty sequence.
    ''' </summary>
    Public Property Positionen As IEnumerable(Of NBookPosition)
        Get
            Return _Positionen
        End Get
        Set(ByVal value As IEnumerable(Of NBookPosition))
            _Positionen = value
        End Set
    End Property

    ''' <summary>
    ''' Lines with their VAT, VAT lines, currency, pay type and amount still open, as a connector that
    ''' books VAT and payments hands them over. All are Nothing or 0 until set.
    ''' </summary>
    Public Property Lines As List(Of NLine)
    Public Property VatLines As List(Of NVatLine)
    Public Property CurrencyCode As String
    Public Property PayType As NPayType
    ''' <summary>
    ''' Decimal, unlike the Double amounts on NBookPosition, so combining the two needs a conversion
    ''' between those types.
    ''' </summary>
    Public Property BookAmountLeft As Decimal

End Class
