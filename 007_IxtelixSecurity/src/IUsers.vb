' Declares the user-collection contract: add and remove users, look one up by Id or user name,
' save, and enumerate. It also offers a positional indexer and a separate lookup by Id.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComVisible(False)>
<Guid("9B12D410-99EE-4823-9E79-9E46C98571E9")>
Public Interface IUsers

#Region "Methoden"

    Sub Add(ByVal user As User)

    Sub Remove(ByVal user As User)

    Function FindById(ByVal id As Integer) As User

    Function FindByUserName(ByVal userName As String) As User

    Function Save() As Boolean

    <Description("Gibt den Enumerator zurück, damit man die Liste durchlaufen kann.")>
    Function GetEnumerator() As Collections.IEnumerator

#End Region

#Region "Eigenschaften"

    ''' <summary>
    ''' The index here is a position in the list, not a user Id; use ItemById to look up by Id.
    ''' </summary>
    Default ReadOnly Property Item(ByVal index As Integer) As User

    ReadOnly Property ItemById(ByVal id As Integer) As User

    ReadOnly Property Count() As Integer

#End Region

End Interface
