#Region "IRefObjHelper interface"
''' <summary>
''' Framework internal usage only
''' </summary>
Friend Interface IRefObjHelper

    ''' <summary>
    ''' Friend-only callbacks through which framework code reports property changes and change-state
    ''' updates to an object.
    ''' </summary>
    Sub OnPropertyChanging(propertyName As String)
    Sub OnPropertyChanged(propertyName As String)
    Sub SetHasChanges()
    Sub TrySetNoHasChanges()

    Sub OnRelCollectionChanged(propertyName As String, notifyCollectionChangedEventArgs As Specialized.NotifyCollectionChangedEventArgs)

End Interface
#End Region
