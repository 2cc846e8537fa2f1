''' <summary>
''' Delegate for the BeforeSaving and BeforeCancelling events, taking cancellable
''' SavingCancelEventArgs.
''' </summary>
Public Delegate Sub SavingCancelEventHandler(ByVal sender As Object, ByVal e As SavingCancelEventArgs)
