''' <summary>
''' Logs on to a Sage 50 client over COM (late bound, the server is made by its ProgId) and hands out
''' the client's bookings, open invoices, person accounts and addresses as typed collections. Before
''' Login and after Logout FibuClient and the collections are Nothing.
''' </summary>
Public Class Manager
  Implements IDisposable

  ''' <summary>
  ''' ProgId of the Sage 50 Fibu client object.
  ''' </summary>
  Public Const ProgIdFibuClient As String = "Sage50.FibuMandant"

  Private _fibuClient As Object
  Private _bookings As Bookings
  Private _openInvoices As OpenInvoices
  Private _personAccounts As PersonAccounts
  Private _addresses As Addresses

  ''' <summary>
  ''' Logs on to the client (its name or path, as the server takes it). A status other than 0 throws,
  ''' and the manager stays without a client.
  ''' </summary>
  Public Sub Login(client As String, user As String, password As String, Optional loginType As LoginType = LoginType.FibuNT)
    Dim fibuClient As Object = CreateObject(ProgIdFibuClient)
    Dim state As Integer = fibuClient.Anmelden(client, user, password, CInt(loginType))
    If state <> 0 Then Throw New InvalidOperationException("Anmeldung am Sage 50 Mandanten fehlgeschlagen. Status " & state.ToString)

    Me._fibuClient = fibuClient
    Me._bookings = New Bookings(fibuClient.Buchungen, Me)
    Me._openInvoices = New OpenInvoices(fibuClient.OffenePosten, Me)
    Me._personAccounts = New PersonAccounts(fibuClient.Personenkonten, Me)
    Me._addresses = New Addresses(fibuClient.Adressen, Me)
  End Sub

  Public Sub Logout()
    If Me._fibuClient Is Nothing Then Return

    Me._bookings.Dispose()
    Me._openInvoices.Dispose()
    Me._personAccounts.Dispose()
    Me._addresses.Dispose()
    Me._bookings = Nothing
    Me._openInvoices = Nothing
    Me._personAccounts = Nothing
    Me._addresses = Nothing
    Me._fibuClient.Abmelden()
    Me._fibuClient = Nothing
  End Sub

  Public ReadOnly Property FibuClient As Object
    Get
      Return Me._fibuClient
    End Get
  End Property

  Public ReadOnly Property Bookings As Bookings
    Get
      Return Me._bookings
    End Get
  End Property

  Public ReadOnly Property OpenInvoices As OpenInvoices
    Get
      Return Me._openInvoices
    End Get
  End Property

  Public ReadOnly Property PersonAccounts As PersonAccounts
    Get
      Return Me._personAccounts
    End Get
  End Property

  Public ReadOnly Property Addresses As Addresses
    Get
      Return Me._addresses
    End Get
  End Property

  Public Sub Dispose() Implements IDisposable.Dispose
    Logout()
  End Sub
End Class
