' Declares the login contract. Login takes an optional user name, password and profile, each
' defaulting to an empty string, and returns an integer. Logout has no arguments. The properties
' expose the connection string, executable, product and user list, and ProfileName can also be
' set.
Imports Ixtelix.Ces.Api

Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComVisible(False)>
<Guid("FFFCC3F5-8EE5-458F-9202-A635EA64AFCC")>
Public Interface ISecurity

#Region "Methods"

    Function Login(Optional ByVal userName As String = "", Optional ByVal password As String = "", Optional ByVal profileName As String = "") As Integer

    Sub Logout()

#End Region

#Region "Properties"

    <Description("Gibt den aktuellen ConnectionString zur Datenbank zurück.")>
    ReadOnly Property ConnectionString() As String

    <Description("Gibt das aktuelle Profil zurück oder setzt dieses.")>
    Property ProfileName() As String

    ReadOnly Property ExecutableApp() As String

    ReadOnly Property Product() As Products

    <Description("Gibt die Liste aller Benutzer zurück.")>
    ReadOnly Property Users() As Users

#End Region

End Interface
