''' <summary>
''' Period record with year, month, position, closing flag, and string identifiers.
''' </summary>
Public Class Periode
  Public Property jahr As Integer
  Public Property pos As Integer
  Public Property bez As String
  Public Property oidjahr As String
  Public Property abschluss As Integer
  Public Property oid As String
  Public Property monat As Integer
End Class
