''' <summary>
''' Wraps one late-bound open-invoice record and passes each property through to the member of the
''' same name on that object. The linked person account is resolved through the manager by PKNr.
''' </summary>
Public Class OpenInvoice
  Private _fibuOpenInvoices As Object
  Private _manager As Manager

  Friend Sub New(fibuOpenInvoices As Object, manager As Manager)
    Me._fibuOpenInvoices = fibuOpenInvoices
    Me._manager = manager
  End Sub

  Public Property OPNr() As String
    Get
      Return _fibuOpenInvoices.OPNr
    End Get
    Set(ByVal Value As String)
      _fibuOpenInvoices.OPNr = Value
    End Set
  End Property

  Public Property Text() As String
    Get
      Return _fibuOpenInvoices.Text
    End Get
    Set(ByVal Value As String)
      _fibuOpenInvoices.Text = Value
    End Set
  End Property

  Public Property Datum() As Date
    Get
      Return _fibuOpenInvoices.Datum
    End Get
    Set(ByVal Value As Date)
      _fibuOpenInvoices.Datum = Value
    End Set
  End Property

  Public Property BetragFaktura() As Double
    Get
      Return _fibuOpenInvoices.BetragFaktura
    End Get
    Set(ByVal Value As Double)
      _fibuOpenInvoices.BetragFaktura = Value
    End Set
  End Property

  Public Property PKNr() As Integer
    Get
      Return _fibuOpenInvoices.PKNr
    End Get
    Set(ByVal Value As Integer)
      _fibuOpenInvoices.PKNr = Value
    End Set
  End Property

  Public ReadOnly Property PersonAccount() As PersonAccount
    Get
      ' PKNr 0 counts as no linked account, so Nothing is returned without a lookup.
      If Me.PKNr = 0 Then Return Nothing

      Return Me._manager.PersonAccounts.ItemByPkNr(Me.PKNr)
    End Get
  End Property

  Public Property AdrId() As String
    Get
      Return _fibuOpenInvoices.AdrId
    End Get
    Set(ByVal Value As String)
      _fibuOpenInvoices.AdrId = Value
    End Set
  End Property

  Public Overrides Function ToString() As String
    ' The fields are joined by single spaces, and the date uses ToShortDateString, so its format
    ' follows the current culture.
    Return Me.OPNr & " " & Me.Text & " " & Me.Datum.ToShortDateString
  End Function
End Class
