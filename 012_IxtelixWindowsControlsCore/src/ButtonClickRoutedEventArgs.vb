' Adds to the cancelable routed event arguments it inherits which ButtonType was clicked. Each
' constructor hands the routed event and source to the base and stores the button.
Imports System.Windows

Public Class ButtonClickRoutedEventArgs
  Inherits CancelRoutedEventArgs

  Private _button As ButtonType

  Public Sub New(button As ButtonType)
    MyBase.New()
    _button = button
  End Sub

  Public Sub New(button As ButtonType, routedEvent As RoutedEvent)
    MyBase.New(routedEvent)
    _button = button
  End Sub

  Public Sub New(button As ButtonType, routedEvent As RoutedEvent, source As Object)
    MyBase.New(routedEvent, source)
    _button = button
  End Sub

  ''' <summary>
  ''' Settable, so a handler can change the reported button after construction.
  ''' </summary>
  Public Property Button As ButtonType
    Get
      Return _button
    End Get
    Set(value As ButtonType)
      _button = value
    End Set
  End Property

End Class
