' Stand-in for the Sage 50 Fibu COM server: the client object that CreateObject makes by the ProgId
' "Sage50.FibuMandant" (on Mono, Microsoft.VisualBasic finds the class by its ProgId attribute in
' the assemblies beside the caller). Anmelden reads the client's records from an XML file, whose
' path stands for the client: <Mandant Benutzer=".." Passwort=".."> with <Buchung .../>, <OP .../>,
' <PK .../> and <Adresse .../> elements, one attribute per field. Nothing is written back.
Imports System.Runtime.InteropServices

<ProgId("Sage50.FibuMandant")>
Public Class Mandant
    Public Property Buchungen As Buchungen
    Public Property OffenePosten As OffenePosten
    Public Property Personenkonten As Personenkonten
    Public Property Adressen As Adressen

    ''' <summary>0 when the file's user and password match, 1 when not.</summary>
    Public Function Anmelden(mandant As String, benutzer As String, passwort As String, loginType As Integer) As Integer
        Dim root = XDocument.Load(mandant).Root
        If benutzer <> root.@Benutzer OrElse passwort <> root.@Passwort Then Return 1
        Buchungen = New Buchungen(root)
        OffenePosten = New OffenePosten(root)
        Personenkonten = New Personenkonten(root)
        Adressen = New Adressen(root)
        Return 0
    End Function

    Public Sub Abmelden()
        Buchungen = Nothing
        OffenePosten = Nothing
        Personenkonten = Nothing
        Adressen = Nothing
    End Sub

    Public ReadOnly Property AnzBuchungen As Integer
        Get
            Return Buchungen.Anzahl
        End Get
    End Property

    Public ReadOnly Property AnzOP As Integer
        Get
            Return OffenePosten.Anzahl
        End Get
    End Property

    Public ReadOnly Property AnzPK As Integer
        Get
            Return Personenkonten.Anzahl
        End Get
    End Property
End Class
