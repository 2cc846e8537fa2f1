''' <summary>
''' Signature for handlers taking the sender and a TextWritedEventArgs instance.
''' </summary>
Public Delegate Sub TextWritedEventHandler(ByVal sender As Object, ByVal e As TextWritedEventArgs)
