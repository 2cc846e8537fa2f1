''' <summary>
''' Property bag with lowercase names: nrvon and nrbis are integer bounds, format and art are text,
''' and oid-suffixed strings hold identifiers.
''' </summary>
Public Class NrKreis
  Public Property oidbuchungskreis As String
  Public Property oidperiode As String
  Public Property zuordnung As String
  Public Property nrvon As Integer
  Public Property art As String
  Public Property bez As String
  Public Property format As String
  Public Property oidjahr As String
  Public Property oid As String
  Public Property nrbis As Integer
  Public Property inaktiv As Integer
  Public Property isprimar As Integer
End Class
