''' <summary>
''' A budget amount of one account and period (category budget). Lower-case names are the JSON
''' field names.
''' </summary>
Public Class Budget
  Public Property budget As Double
  Public Property oidkonto As String
  Public Property oidperiode As String
  Public Property mandantnr As Integer
End Class
