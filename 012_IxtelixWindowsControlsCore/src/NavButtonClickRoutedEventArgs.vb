' Adds to the cancelable routed event arguments it inherits which NavButtonType was clicked. Each
' constructor hands the routed event and source to the base and stores the button.
Imports System.Windows

Public Class NavButtonClickRoutedEventArgs
  Inherits CancelRoutedEventArgs

  Private _button As NavButtonType

  Public Sub New(button As NavButtonType)
    MyBase.New()
    _button = button
  End Sub

  Public Sub New(button As NavButtonType, routedEvent As RoutedEvent)
    MyBase.New(routedEvent)
    _button = button
  End Sub

  Public Sub New(button As NavButtonType, routedEvent As RoutedEvent, source As Object)
    MyBase.New(routedEvent, source)
    _button = button
  End Sub

  ''' <summary>
  ''' Settable, so a handler can change the reported navigation button after construction.
  ''' </summary>
  Public Property Button As NavButtonType
    Get
      Return _button
    End Get
    Set(value As NavButtonType)
      _button = value
    End Set
  End Property

End Class
