''' <summary>
''' Delegate for the AfterSaving and AfterCancelling events, taking SavingEventArgs.
''' </summary>
Public Delegate Sub SavingEventHandler(ByVal sender As Object, ByVal e As SavingEventArgs)
