Imports System.ComponentModel

''' <summary>
''' Base of the view models: raises PropertyChanged for a property name.
''' </summary>
Public MustInherit Class ViewModelBase
  Implements INotifyPropertyChanged

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Overridable Sub OnPropertyChanged(propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub

End Class
