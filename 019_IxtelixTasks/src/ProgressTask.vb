''' <summary>
''' Init is zero, so an unset ProgressTask value reads as Init.
''' </summary>
Public Enum ProgressTask
  Init = 0
  Progress
  ''' <summary>
  ''' Name used by LongRunningTask.SetProgress for Init: sets the maximum and restarts the count.
  ''' </summary>
  StartNewProgress = Init
End Enum
