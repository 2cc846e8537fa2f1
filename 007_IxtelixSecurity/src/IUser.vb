Imports System.Runtime.InteropServices

<ComVisible(False)>
<Guid("E35FA2A9-AE41-4FEF-8559-28A427ED9237")>
Public Interface IUser

#Region "Methoden"

#End Region

#Region "Eigenschaften"

    ''' <summary>
    ''' Read-only: the value comes from the stored row and cannot be set through this interface.
    ''' </summary>
    ReadOnly Property Id() As Integer

    ''' <summary>
    ''' Gibt den BenutzerNamen zurück oder setzt diesen.
    ''' </summary>
    Property UserName() As String

    ''' <summary>
    ''' Gibt das Kennwort zurück oder setzt dieses.
    ''' </summary>
    Property Password() As String

    ''' <summary>
    ''' Gibt den Namen zurück oder setzt diesen.
    ''' </summary>
    Property Name() As String

    ''' <summary>
    ''' Gibt die Bezeichnung zurück oder setzt diese.
    ''' </summary>
    Property Description() As String

    ''' <summary>
    ''' Gibt den Typ der Benutzeranmeldung zurück oder setzt diesen.
    ''' </summary>
    ''' <value>The type of the log on.</value>
    Property LogOnType() As LogOnTypes

    ''' <summary>
    ''' Gibt das Datum der letzten Anmeldung zurück oder setzt dieses.
    ''' </summary>
    ''' <value>The last log on date.</value>
    Property LastLogOn() As DateTime

    ''' <summary>
    ''' Settable like LastLogOn, so both can be updated together when a sign-in is recorded.
    ''' </summary>
    Property LogOnCount() As Integer

#End Region

End Interface
