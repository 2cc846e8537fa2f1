''' <summary>
''' Event signature passing the sender and RptClickedEventArgs.
''' </summary>
Public Delegate Sub RptClickedEventHandler(sender As Object, e As RptClickedEventArgs)
