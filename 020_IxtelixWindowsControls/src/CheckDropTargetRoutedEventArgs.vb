Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Used for checking a drop target
''' </summary>
Public Class CheckDropTargetRoutedEventArgs
    Inherits RoutedEventArgs
    ''' <summary>
    ''' Both rows are fixed at construction. Only IsValid can be changed by handlers.
    ''' </summary>
    Private ReadOnly _DraggedItem As DataGridRow
    Private ReadOnly _TargetItem As DataGridRow
    Private _IsValid As Boolean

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
        ' A drop is refused unless some handler sets IsValid to True. Every check gets a new
        ' instance, so a verdict never carries over. The check runs on each drag-over and once
        ' more after the drag ends.
        IsValid = False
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

    ''' <summary>
    ''' Determines whether the drop is valid
    ''' </summary>
    Public Property IsValid As Boolean
        Get
            Return _IsValid
        End Get
        Set(value As Boolean)
            _IsValid = value
        End Set
    End Property
End Class

Public Delegate Sub CheckDropTargetRoutedEventHandler(sender As Object, e As CheckDropTargetRoutedEventArgs)
