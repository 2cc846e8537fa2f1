''' <summary>
''' Class with the single string property Property1 and no behavior.
''' </summary>
Public Class Rootobject
  Public Property Property1 As String
End Class
