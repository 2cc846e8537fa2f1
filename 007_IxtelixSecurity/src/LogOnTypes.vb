' Lists the login modes stored per user: none, Windows login with or without a password prompt, or
' ignoring Windows login.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComVisible(False)>
<Description("Verfügbare Login-Typen.")>
<Guid("482825F3-241C-4A3C-9615-4DE7BC76B1A1")>
Public Enum LogOnTypes
    <Description("Keine")> None = 0
    <Description("Windows Login ohne Passwortabfrage.")> NoPasswordPrompt = 1
    <Description("Windows Login mit Passwortabfrage.")> WithPaswordPrompt = 2
    <Description("Windows Login ignorieren.")> IgnoreWindowsLogOn = 3
End Enum
