Imports System.Windows

''' <summary>
''' Routed event data that a handler along the route can use to cancel the action.
''' </summary>
Public Class CancelRoutedEventArgs
  Inherits RoutedEventArgs

  Private _cancel As Boolean

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(routedEvent As RoutedEvent)
    MyBase.New(routedEvent)
  End Sub

  Public Sub New(routedEvent As RoutedEvent, source As Object)
    MyBase.New(routedEvent, source)
  End Sub

  Public Property Cancel As Boolean
    Get
      Return _cancel
    End Get
    Set(value As Boolean)
      _cancel = value
    End Set
  End Property

End Class

Public Delegate Sub CancelRoutedEventHandler(sender As Object, e As CancelRoutedEventArgs)

Public Delegate Sub NavButtonClickRoutedEventHandler(sender As Object, e As NavButtonClickRoutedEventArgs)
