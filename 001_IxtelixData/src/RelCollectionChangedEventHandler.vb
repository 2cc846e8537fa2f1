' Declares the delegate for RelCollectionChanged, carrying RelCollectionChangedEventArgs.
#Region "RelCollectionChanged - Event Handler and EventArgs"
Public Delegate Sub RelCollectionChangedEventHandler(sender As Object, e As RelCollectionChangedEventArgs)

#End Region
