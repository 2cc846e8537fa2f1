''' <summary>
''' Init is zero, so an unset ProgressTask value reads as Init.
''' </summary>
Public Enum ProgressTask
  Init = 0
  Progress
End Enum
