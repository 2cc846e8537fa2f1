''' <summary>
''' Data holder for one period, with its own Oid, the Oid of its year, Jahr and Monat numbers, a
''' Bezeichnung, a Status and a Pos, all settable without checks. ToString shows only Jahr and
''' Monat.
''' </summary>
Public Class NPeriod

    Private _Oid As Guid
    Private _OidJahr As Guid
    Private _Jahr As Integer
    Private _Monat As Integer
    Private _Bezeichnung As String
    Private _Status As Integer
    Private _Pos As Integer

    Public Property Oid As Guid
        Get
            Return _Oid
        End Get
        Set(ByVal value As Guid)
            _Oid = value
        End Set
    End Property

    Public Property OidJahr As Guid
        Get
            Return _OidJahr
        End Get
        Set(ByVal value As Guid)
            _OidJahr = value
        End Set
    End Property

    Public Property Jahr As Integer
        Get
            Return _Jahr
        End Get
        Set(ByVal value As Integer)
            _Jahr = value
        End Set
    End Property

    Public Property Monat As Integer
        Get
            Return _Monat
        End Get
        Set(ByVal value As Integer)
            _Monat = value
        End Set
    End Property

    Public Property Bezeichnung As String
        Get
            Return _Bezeichnung
        End Get
        Set(ByVal value As String)
            _Bezeichnung = value
        End Set
    End Property

    Public Property Status As Integer
        Get
            Return _Status
        End Get
        Set(ByVal value As Integer)
            _Status = value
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

    ''' <summary>
    ''' Joins Jahr and Monat with a dot and no padding, so Jahr 5 with Monat 3 gives "5.3" and with
    ''' Monat 12 gives "5.12". As text these do not sort in month order, and an unset period prints
    ''' "0.0".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As New Text.StringBuilder
        s.Append(Jahr)
        s.Append(".")
        s.Append(Monat)
        Return s.ToString
    End Function
End Class
