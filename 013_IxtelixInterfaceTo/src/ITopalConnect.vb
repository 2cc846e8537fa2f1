' Declares a COM-visible contract for connecting to a Topal server. Read-only properties expose
' the user name, password, IP, client, business year, full-year text and profile name. Two
' functions connect: one from a file path alone, and one with an explicit profile, credentials,
' client ID and business-year ID. Both return a string.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Ixtelix.Interface.Global
Imports TopalServerAPI
Imports Microsoft.Win32

''' <summary>
''' Schnittstelle zum Verbinden mit Topal.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<Guid("F7EB9297-4A48-44F8-9A84-500B201E9096")>
Public Interface ITopalConnect

#Region "Eigenschaften "
    <Description("Gibt den angegebenen Benutzernamen zurück.")>
    ReadOnly Property UserName() As String
    <Description("Gibt das angegebene Passwort zurück.")>
    ReadOnly Property Password() As String
    <Description("Gibt die angegebene IP-Adresse zurück.")>
    ReadOnly Property IP() As String
    ''' <summary>
    ''' Only the first three properties carry a Description attribute; these remaining ones appear
    ''' without a property-grid text.
    ''' </summary>
    ReadOnly Property ClientId() As Integer
    ReadOnly Property ClientName() As String
    ReadOnly Property BusinessYear() As Integer
    ReadOnly Property FullYear() As String
    ReadOnly Property TopalProfileName() As String

#End Region

#Region "Methoden "

    ''' <summary>
    ''' Verbindet zu Topal 
    ''' </summary>
    Function ConnectTopal(cesFile As String) As String

    ''' <summary>
    ''' Verbindet zu Topal mit den angegebenen Parametern.
    ''' </summary>
    Function ConnectToTopal(cesFile As String, profileName As String, username As String, password As String, clientId As Integer, businessYearId As Integer) As String

#End Region

End Interface
