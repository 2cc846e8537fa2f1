''' <summary>
''' Callback shape for reporting a progress step, its value and extra text.
''' </summary>
Public Delegate Sub SetProgressHandler(progressTask As ProgressTask, value As Integer, additionalProgressText As String)
