Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Attached property ScrollOnDragDrop: while something is dragged over the element, the first
''' ScrollViewer inside it scrolls when the mouse is near its top or bottom edge.
''' </summary>
Public NotInheritable Class DragDropExtension

    ''' <summary>
    ''' Distance from the edge, in pixels, within which a drag scrolls.
    ''' </summary>
    Private Const ScrollMargin As Double = 20.0

    ''' <summary>
    ''' ScrollOnDragDrop set to True attaches a PreviewDragOver handler to the element, and set to
    ''' False removes it. On each drag-over event the handler searches the element's visual tree
    ''' depth-first for the first ScrollViewer. When the pointer is within ScrollMargin of the
    ''' element's top or bottom, the handler scrolls that viewer one line. The handler is Shared and
    ''' keeps no per-element state, so the same code serves every element that has the property set.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly ScrollOnDragDropProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ScrollOnDragDrop", GetType(Boolean), GetType(DragDropExtension),
                                            New PropertyMetadata(False, AddressOf OnScrollOnDragDropChanged))

    Public Shared Function GetScrollOnDragDrop(element As DependencyObject) As Boolean
        If element Is Nothing Then Throw New ArgumentNullException("element")
        Return CBool(element.GetValue(ScrollOnDragDropProperty))
    End Function

    Public Shared Sub SetScrollOnDragDrop(element As DependencyObject, value As Boolean)
        If element Is Nothing Then Throw New ArgumentNullException("element")
        element.SetValue(ScrollOnDragDropProperty, value)
    End Sub

    Private Shared Sub OnScrollOnDragDropChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim container As UIElement = TryCast(d, UIElement)
        If container Is Nothing Then Exit Sub

        ' Removing the handler first keeps at most one subscription, because removing a handler
        ' that was never added does nothing. Setting True again therefore does not double the
        ' scroll speed.
        RemoveHandler container.PreviewDragOver, AddressOf OnContainerPreviewDragOver
        If CBool(e.NewValue) Then AddHandler container.PreviewDragOver, AddressOf OnContainerPreviewDragOver
    End Sub

    Private Shared Sub OnContainerPreviewDragOver(sender As Object, e As DragEventArgs)
        Dim container As FrameworkElement = TryCast(sender, FrameworkElement)
        If container Is Nothing Then Exit Sub

        Dim scrollViewer As ScrollViewer = GetFirstVisualChild(Of ScrollViewer)(container)
        If scrollViewer Is Nothing Then Exit Sub

        ' The position is measured relative to the container, not to the ScrollViewer: with
        ' ActualHeight 300 the upper zone is y below 20 and the lower zone is y above 280.
        Dim y As Double = e.GetPosition(container).Y
        If y < ScrollMargin Then
            ' Each event scrolls one line. PreviewDragOver keeps firing while the drag continues,
            ' so scrolling goes on as long as the pointer stays in the edge zone.
            scrollViewer.LineUp()
        ElseIf y > container.ActualHeight - ScrollMargin Then
            scrollViewer.LineDown()
        End If
    End Sub

    Private Shared Function GetFirstVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
            Dim result As T = TryCast(child, T)
            ' Depth-first: a child's whole subtree is searched before its next sibling, so a
            ' ScrollViewer nested inside the first child wins over a direct later child.
            If result Is Nothing Then result = GetFirstVisualChild(Of T)(child)
            If result IsNot Nothing Then Return result
        Next
        Return Nothing
    End Function

End Class
