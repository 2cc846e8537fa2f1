Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Used for the dropped successful event
''' </summary>
Public Class DroppedSuccessfulRoutedEventArgs
    Inherits RoutedEventArgs
    ''' <summary>
    ''' Raised only after the drag returned Move with a target row that differs from the dragged
    ''' row. CheckDropTarget must also have approved that final pair.
    ''' </summary>
    Private ReadOnly _DraggedItem As DataGridRow
    Private ReadOnly _TargetItem As DataGridRow

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="routedEvent">Routed event</param>
    ''' <param name="draggedItem">Dragged item</param>
    ''' <param name="targetItem">Target item</param>
    Public Sub New(routedEvent As RoutedEvent, draggedItem As DataGridRow, targetItem As DataGridRow)
        MyBase.New(routedEvent)
        _DraggedItem = draggedItem
        _TargetItem = targetItem
    End Sub

    ''' <summary>
    ''' Returns the dragged item
    ''' </summary>
    Public ReadOnly Property DraggedItem As DataGridRow
        Get
            Return _DraggedItem
        End Get
    End Property

    ''' <summary>
    ''' Returns the target item
    ''' </summary>
    Public ReadOnly Property TargetItem As DataGridRow
        Get
            Return _TargetItem
        End Get
    End Property
End Class

Public Delegate Sub DroppedSuccessfulRoutedEventHandler(sender As Object, e As DroppedSuccessfulRoutedEventArgs)
