''' <summary>
''' Names five execution states; None comes first, so it is the value an unset variable of this type
''' holds.
''' </summary>
Public Enum ExecutionMode
  None
  ErrorMode
  ReadOnlyMode
  NormalMode
  DemoMode
End Enum
