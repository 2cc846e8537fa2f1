' Turns a server NResult with a text message into an NResult(Of Integer) that carries a booking
' number or FAIL_INT. Codes other than accepted pass through unchanged with the raw message. An
' accepted response is tested against known message patterns in a fixed order, and the first hit
' decides the code. The returned message is cut down to the quoted parts of the response.
Imports System.Text.RegularExpressions
Imports Ixtelix.ThirdParty.PreInterface

Public Class RegexMatcher
  ''' <summary>
  ''' Returned as the value whenever no booking number could be taken from the response.
  ''' </summary>
  Public Const FAIL_INT As Integer = -1

  Private Shared addedBookingPattern As String = "Buchung\s([\w-]+)\sgespeichert"
  Private Shared alreadyBookedPattern As String = "Eine Buchung mit BelegNr\s([\w-]+)\sist bereits vorhanden"
  Private Shared accountNotFoundPattern As String = "Konto nicht gefunden: (\d+)"
  Private Shared responsePrintPattern As String = """([^""]+)"""
  ''' <summary>
  ''' "RE-123" yields "123", and "123" with no prefix also yields "123".
  ''' </summary>
  Private Shared bookingNrPattern As String = "(?:\w+-)?(\d+)"
  ''' <summary>
  ''' The two spaces before "ist" must occur literally in the message.
  ''' </summary>
  Private Shared closedPeriodPattern As String = "Die Periode (.+)  ist schon abgeschlossen."
  Private Shared addedBudgetPattern As String = "Budgetbeträge gespeichert"

  Public Shared Function InterpretServerResponse(result As NResult) As NResult(Of Integer)
    Dim message As String = result.Message
    Dim prettyMsg As String = PrettifyResponse(result.Message)

    If result.Code <> NResponseCode.accepted Then
      ' The raw message is passed on here, not the shortened one.
      Return New NResult(Of Integer)(result.Code, result.Message, FAIL_INT)
    Else
      'Know RegexPatterns
      Dim matchBookingAdded As Match = Regex.Match(message, addedBookingPattern)
      If matchBookingAdded.Success Then
        ' "Buchung RE-42 gespeichert" captures "RE-42", which becomes 42.
        Dim bookingNrInt = GetBookingNrInt(matchBookingAdded.Groups(1).ToString)
        Return New NResult(Of Integer)(NResponseCode.accepted, prettyMsg, bookingNrInt)
      End If
      ' A plain substring test, since this message carries no value to capture.
      If message.IndexOf(addedBudgetPattern) > -1 Then 'Kein Match-Pattern für das hier, darum IF
        Return New NResult(Of Integer)(NResponseCode.accepted, prettyMsg, 0)
      End If
      Dim alreadyBookedMatch As Match = Regex.Match(message, alreadyBookedPattern)
      If alreadyBookedMatch.Success Then
        ' A response the server marks as accepted is turned into exceptionOccured when it reports
        ' a duplicate BelegNr.
        Return New NResult(Of Integer)(NResponseCode.exceptionOccured, prettyMsg, FAIL_INT)
      End If
      Dim accountNotFoundMatch As Match = Regex.Match(message, accountNotFoundPattern)
      If accountNotFoundMatch.Success Then
        Return New NResult(Of Integer)(NResponseCode.invalidMirusDataset, prettyMsg, FAIL_INT) 'Ungelöstes Problem: Bei MIRUS wird ein Buchungssatz nur mit Konto erstellt?? Mit Konto und Betrag zu wenig.
      End If
      Dim matchClosedPeriod As Match = Regex.Match(message, closedPeriodPattern)
      If matchClosedPeriod.Success Then
        Return New NResult(Of Integer)(NResponseCode.invalidMirusDataset, prettyMsg, FAIL_INT)
      End If
    End If
    ' An accepted response that matches none of the patterns ends here as unkownError.
    Return New NResult(Of Integer)(NResponseCode.unkownError, prettyMsg, FAIL_INT)
  End Function

  Private Shared Function GetBookingNrInt(bookingNr As String) As Integer
    Dim intString As String = Regex.Match(bookingNr, bookingNrPattern).Groups(1).ToString
    ' A booking number without digits, such as "ABC", leaves the group empty, and CInt then
    ' throws.
    Return CInt(intString)
  End Function

  Private Shared Function PrettifyResponse(response As String) As String
    ' A response with "Status" and "OK" in double quotes becomes those two words on separate
    ' lines; text with no quotes is returned unchanged.
    Dim matches As MatchCollection = Regex.Matches(response, responsePrintPattern)
    If matches.Count > 0 Then
      Dim list As New List(Of String)
      For i As Integer = 0 To matches.Count - 1
        list.Add(matches(i).Groups(1).ToString)
      Next
      Return String.Join(vbNewLine, list)
    End If
    Return response
  End Function

End Class
