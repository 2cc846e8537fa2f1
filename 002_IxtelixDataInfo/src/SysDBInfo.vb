Imports Ixtelix.Data.Core

''' <summary>
''' Verbindungs- und Server-Informationen der System-Datenbank (ohne Schema-Listen).
''' Öffnet die Verbindung zur Prüfung und schliesst sie wieder.
''' </summary>
Public NotInheritable Class SysDBInfo
    Inherits DBInfoBase

    Public Sub New(provider As ProviderName, connectionString As String)
        MyBase.New(provider, connectionString)
    End Sub

End Class
