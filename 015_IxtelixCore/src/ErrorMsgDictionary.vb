Imports System.Text

''' <summary>
''' Fehlermeldungen unter dem Namen "Typ.Eigenschaft" (oder dem Typnamen für Objektfehler).
''' </summary>
Public Class ErrorMsgDictionary
    Inherits Dictionary(Of String, ErrorMsg)

    ''' <summary>
    ''' Übernimmt die Meldungen einer anderen Auflistung; schon vorhandene Schlüssel bleiben.
    ''' </summary>
    Public Sub AddRange(errorMsgs As ErrorMsgDictionary)
        If errorMsgs Is Nothing Then Return
        For Each itm As KeyValuePair(Of String, ErrorMsg) In errorMsgs
            If Not ContainsKey(itm.Key) Then Add(itm.Key, itm.Value)
        Next
    End Sub

    ''' <summary>
    ''' Gibt alle Meldungen zeilenweise als Text zurück.
    ''' </summary>
    Public Function CreateErrorText() As String
        Dim builder As New StringBuilder()
        For Each msg As ErrorMsg In Values
            If builder.Length > 0 Then builder.AppendLine()
            builder.Append(msg.Message)
        Next
        Return builder.ToString()
    End Function
End Class
