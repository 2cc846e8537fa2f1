' Stand-in for the Topal server API (namespaces TopalServerAPI, TopalClient and TopalTypes): a
' Manager that logs on to a Topal server and lists its clients (Mandanten) with their fiscal years.
' The server is simulated in this process: it answers on ServerIP for the users in ServerUsers, with
' the clients in ServerClients, all filled in by the host.
Namespace TopalTypes
    Public Interface IClient
        ReadOnly Property ID As Integer
        ReadOnly Property Name As String
    End Interface

    Public Interface IFiscalYear
        ReadOnly Property ID As Integer
        ReadOnly Property DateFrom As Date
        ReadOnly Property DateUntil As Date
    End Interface
End Namespace

Namespace TopalClient
    Public Class Client
        Implements TopalTypes.IClient

        Public Sub New(id As Integer, name As String, ParamArray fiscalYears As FiscalYear())
            Me.ID = id
            Me.Name = name
            Me.FiscalYears = fiscalYears.ToList()
        End Sub

        Public ReadOnly Property ID As Integer Implements TopalTypes.IClient.ID
        Public ReadOnly Property Name As String Implements TopalTypes.IClient.Name
        Public ReadOnly Property FiscalYears As List(Of FiscalYear)

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class FiscalYear
        Implements TopalTypes.IFiscalYear

        Public Sub New(id As Integer, dateFrom As Date, dateUntil As Date)
            Me.ID = id
            Me.DateFrom = dateFrom
            Me.DateUntil = dateUntil
        End Sub

        Public ReadOnly Property ID As Integer Implements TopalTypes.IFiscalYear.ID
        Public ReadOnly Property DateFrom As Date Implements TopalTypes.IFiscalYear.DateFrom
        Public ReadOnly Property DateUntil As Date Implements TopalTypes.IFiscalYear.DateUntil

        Public Overrides Function ToString() As String
            Return DateFrom.ToString("d") & " - " & DateUntil.ToString("d")
        End Function
    End Class
End Namespace

Namespace TopalServerAPI
    Public Class Manager
        Implements IDisposable

        Public Shared Property ServerIP As String = "localhost"
        Public Shared ReadOnly Property ServerUsers As New Dictionary(Of String, String)
        Public Shared ReadOnly Property ServerClients As New List(Of TopalClient.Client)

        Public ReadOnly Property IsLogined As Boolean
        Public ReadOnly Property Clients As New List(Of TopalClient.Client)
        ''' <summary>The current client, the first one after LoadGlobalClients.</summary>
        Public ReadOnly Property Client As TopalClient.Client
        ''' <summary>The current client's last fiscal year.</summary>
        Public ReadOnly Property FiscalYear As TopalClient.FiscalYear

        Public Function Login(ip As String, user As String, password As String, ByRef message As String) As Boolean
            Dim known As String = Nothing
            If Not String.Equals(ip, ServerIP, StringComparison.OrdinalIgnoreCase) Then
                message = "Der Topal Server " & ip & " ist nicht erreichbar."
            ElseIf Not ServerUsers.TryGetValue(user, known) OrElse known <> password Then
                message = "Benutzer oder Passwort ist falsch."
            Else
                message = ""
                _IsLogined = True
            End If
            Return _IsLogined
        End Function

        Public Sub LoadGlobalClients()
            Clients.Clear()
            Clients.AddRange(ServerClients)
            SetGlobalClient(Clients.FirstOrDefault())
        End Sub

        Public Sub SetGlobalClient(client As TopalClient.Client)
            _Client = client
            _FiscalYear = client?.FiscalYears.LastOrDefault()
        End Sub

        Public Sub Logout()
            _IsLogined = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Logout()
        End Sub
    End Class
End Namespace
