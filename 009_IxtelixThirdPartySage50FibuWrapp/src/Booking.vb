''' <summary>
''' Wraps one late-bound booking record, and each property reads or writes the member of the same
''' name on that object, with the result converted to the declared type at run time. The related
''' open invoice is looked up through the manager by OPNr. ToString builds a one-line summary of the
''' key fields.
''' </summary>
Public Class Booking
  Private _manager As Manager
  Private _fibuBookings As Object

  Friend Sub New(fibuBookings As Object, manager As Manager)
    Me._fibuBookings = fibuBookings
    Me._manager = manager
  End Sub

  Public Property BelegNr() As Integer
    Get
      Return _fibuBookings.BelegNr
    End Get
    Set(ByVal Value As Integer)
      _fibuBookings.BelegNr = Value
    End Set
  End Property

  Public Property BelegIndex() As Short
    Get
      Return _fibuBookings.BelegIndex
    End Get
    Set(ByVal Value As Short)
      _fibuBookings.BelegIndex = Value
    End Set
  End Property

  Public Property GKontoNr() As String
    Get
      Return _fibuBookings.GKontoNr
    End Get
    Set(ByVal Value As String)
      _fibuBookings.GKontoNr = Value
    End Set
  End Property

  Public Property Betrag() As Double
    Get
      Return _fibuBookings.Betrag
    End Get
    Set(ByVal Value As Double)
      _fibuBookings.Betrag = Value
    End Set
  End Property

  Public Property BetragSteuer() As Double
    Get
      Return _fibuBookings.BetragSteuer
    End Get
    Set(ByVal Value As Double)
      _fibuBookings.BetragSteuer = Value
    End Set
  End Property

  Public Property IstErsteBOP() As Boolean
    Get
      Return _fibuBookings.IstErsteBOP
    End Get
    Set(ByVal Value As Boolean)
      _fibuBookings.IstErsteBOP = Value
    End Set
  End Property

  Public Property OPNr() As String
    Get
      Return _fibuBookings.OPNr
    End Get
    Set(ByVal Value As String)
      _fibuBookings.OPNr = Value
    End Set
  End Property

  Public ReadOnly Property OpenInvoice() As OpenInvoice
    Get
      ' A blank or whitespace OPNr counts as no linked invoice, so Nothing is returned without
      ' asking the manager's collection.
      If String.IsNullOrWhiteSpace(Me.OPNr) Then Return Nothing

      Return Me._manager.OpenInvoices(Me.OPNr)
    End Get
  End Property

  Public Property Text() As String
    Get
      Return _fibuBookings.Text
    End Get
    Set(ByVal Value As String)
      _fibuBookings.Text = Value
    End Set
  End Property

  Public Property KontoNr() As String
    Get
      Return _fibuBookings.KontoNr
    End Get
    Set(ByVal Value As String)
      _fibuBookings.KontoNr = Value
    End Set
  End Property

  Public Property Datum() As Date
    Get
      Return _fibuBookings.Datum
    End Get
    Set(ByVal Value As Date)
      _fibuBookings.Datum = Value
    End Set
  End Property

  Public ReadOnly Property Ursprung() As Source
    Get
      ' The stored value is converted to the Source enum on return, and there is no setter, so the
      ' origin cannot be changed through this wrapper.
      Return _fibuBookings.Ursprung
    End Get
  End Property

  Public Overrides Function ToString() As String
    ' Line breaks are removed from Text to keep the result on one line. For BelegNr 12, BelegIndex
    ' 1, KontoNr 1000, Text "Miete" CRLF "Mai" and OPNr R7, the result is "12; 1; 1000; MieteMai;
    ' OPNr: R7".
    Return Me.BelegNr.ToString & "; " & Me.BelegIndex.ToString & "; " & Me.KontoNr & "; " & Me.Text.Replace(vbNewLine, "") & "; OPNr: " & Me.OPNr
  End Function
End Class
