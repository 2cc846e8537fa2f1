''' <summary>
''' A booking of the web service (category buchung). Lower-case names are the JSON field names.
''' Dates are text ("yyyy-MM-dd"), as they are sent. belegid and pos stay Nothing on a booking that is
''' posted, so the JSON leaves them out.
''' </summary>
Public Class Buchung
  Public Property oid As String
  Public Property belegnr As String
  Public Property belegid As Integer?
  Public Property datum As String
  Public Property buchungsart As String
  Public Property mdatum As String
  Public Property muser As String
  Public Property oidperiode As String
  Public Property oidnrkreis As String
  Public Property positionen As List(Of Positionen)
End Class

''' <summary>
''' One line of a Buchung.
''' </summary>
Public Class Positionen
  Public Property oid As String
  Public Property pos As Integer?
  Public Property btext1 As String
  Public Property btext2 As String
  Public Property betrag As Double
  Public Property kontonr As String
  Public Property sollhaben As Integer
  Public Property oidkostenstelle As String
  Public Property kostenstellenr As String
  Public Property oidkostenschema As String
  Public Property kostenschema As List(Of Kostenschema)
End Class

''' <summary>
''' One cost centre share of a booking line.
''' </summary>
Public Class Kostenschema
  Public Property oid As String
  Public Property kostenstellenr As String
  Public Property prozent As Double
  Public Property betrag As Double
  Public Property fwbetrag As Double
End Class

''' <summary>
''' A deleted booking (category getdelbuch): its oid and the date of deletion.
''' </summary>
Public Class DelBuchungen
  Public Property oid As String
  Public Property datum As String
End Class

''' <summary>
''' A VAT detail line of a booking: account and VAT amount as text.
''' </summary>
Public Class Buchdet
  Public Property kontonr As String
  Public Property USTBetrag As String
End Class
