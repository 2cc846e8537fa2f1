' Extends DataGrid so that a row can be dragged onto another row of the same grid, with a popup
' next to the pointer. A left-button press records the pointer position. Once the pointer moves
' more than 5 pixels on either axis, OnMouseMove takes the row under that press point and starts a
' blocking DoDragDrop. During it, OnDragOver highlights the rows that a CheckDropTarget handler
' accepts, and OnDrop stores the row under the drop point. When DoDragDrop returns Move, the pair
' is checked again and DroppedSuccessful is raised, but the grid itself reorders nothing.
' ResetDrag clears the shared drag fields after each finished or cancelled drag.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Ixtelix.Windows.Tools

''' <summary>
''' DataGrid with AllowDragDrop-Property (simple DragDrop)
''' </summary>
Public Class RowDragDropDataGrid
    Inherits DataGrid

#Region "AllowDragDrop DependencyProperty"
    ''' <summary>
    ''' AllowDragDrop DependencyProperty
    ''' </summary>
    Public Shared ReadOnly AllowDragDropProperty As DependencyProperty = DependencyProperty.Register("AllowDragDrop", GetType(Boolean), GetType(RowDragDropDataGrid), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnAllowDragDropChanged))

    ''' <summary>
    ''' Gets/sets the AllowDragDrop state
    ''' </summary>
    <DefaultValue(False)>
    Public Property AllowDragDrop As Boolean
        Get
            Return CBool(GetValue(AllowDragDropProperty))
        End Get
        Set(value As Boolean)
            SetValue(AllowDragDropProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The single popup used for every drag. OnInitialized adds it as a visual child, OnMouseMove
    ''' opens it when a drag starts, and ResetDrag closes it.
    ''' </summary>
    Private ReadOnly dragPopup As New RowDragDropPopup

    ''' <summary>
    ''' This lets GetCurrentRowIndex measure the pointer relative to each row through
    ''' DragEventArgs.GetPosition, without holding the event args themselves.
    ''' </summary>
    Private Delegate Function GetPosition(element As IInputElement) As Point

    ''' <summary>
    ''' Returns the IsDragged state
    ''' </summary>
    ReadOnly Property IsDragged As Boolean
        Get
            Return _isDragged
        End Get
    End Property
    ''' <summary>
    ''' Set to True only when OnMouseMove finds a source row under the press point. ResetDrag clears
    ''' it.
    ''' </summary>
    Private _isDragged As Boolean

#End Region

    ''' <summary>
    ''' Changed Eventhandler of the AllowDragDrop DependencyProperty
    ''' </summary>
    Private Shared Sub OnAllowDragDropChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Only a real change mirrors the value into AllowDrop, updates the scroll setting and
        ' raises AllowDragDropChanged.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, RowDragDropDataGrid).OnAllowDragDropChanged()
        End If
    End Sub

    Protected Overrides Sub OnInitialized(e As EventArgs)
        ' The popup is not in the template, so it is attached here. The scroll extension starts
        ' out matching the AllowDragDrop value that is set at initialization.
        AddVisualChild(dragPopup)
        DragDropExtension.SetScrollOnDragDrop(Me, AllowDragDrop)
        MyBase.OnInitialized(e)
    End Sub

    Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
        ' Keeps AllowDragDrop equal to AllowDrop in both directions, because
        ' OnAllowDragDropChanged copies the value back. Setting a dependency property to its
        ' current value raises no change, so the two updates stop after one round.
        If e.[Property] Is AllowDropProperty Then AllowDragDrop = AllowDrop
        MyBase.OnPropertyChanged(e)
    End Sub

#Region "Mouse Events"

    Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
        If AllowDragDrop Then
            ' A new press clears the cancel flag left by an Escape and records the origin for the
            ' 5-pixel drag threshold.
            canceled = False
            draggedItem = Nothing
            _target = Nothing
            _lastMouseDown = e.GetPosition(Me)
        End If

        MyBase.OnPreviewMouseLeftButtonDown(e)
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        If AllowDragDrop Then
            canceled = False
            ResetDrag()
        End If

        MyBase.OnMouseLeftButtonUp(e)
    End Sub

    ''' <summary>
    ''' Escape marks the drag as cancelled and restores the source row's selection. The canceled
    ''' flag then makes OnMouseMove, OnDragOver and OnDrop do nothing until the next button press or
    ''' release.
    ''' </summary>
    Protected Overrides Sub OnQueryContinueDrag(e As QueryContinueDragEventArgs)
        If e.EscapePressed Then
            canceled = True
            e.Action = DragAction.Cancel
            If draggedItem IsNot Nothing Then draggedItem.IsSelected = True
            ResetDrag()

            e.Handled = True
        End If

        MyBase.OnQueryContinueDrag(e)
    End Sub

    ''' <summary>
    ''' Closes the popup, makes the grid editable again and clears the source row, the target row
    ''' and the dragged state. rowIndex and lastDragOverItem are left as they are.
    ''' </summary>
    Private Sub ResetDrag()
        dragPopup.IsOpen = False
        IsReadOnly = False
        _target = Nothing
        draggedItem = Nothing
        _isDragged = False
    End Sub

    Private Sub PlacePopup(ByVal currentPosition As Point)
        Dim popupSize As New Size(dragPopup.ActualWidth, dragPopup.ActualHeight)
        ' Places the popup 20 pixels to the right of the pointer so that it does not cover the row
        ' under the cursor.
        Dim newPos As New Point(currentPosition.X + 20, currentPosition.Y)
        dragPopup.PlacementRectangle = New Rect(newPos, popupSize)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        If AllowDragDrop Then
            ' Nothing is dragged unless a row is selected, the drag was not cancelled and the
            ' pointer is over the grid.
            If SelectedItem Is Nothing OrElse canceled OrElse Not IsMouseOver Then
                Return
            End If

            If e.LeftButton = MouseButtonState.Pressed Then
                Dim currentMouse As Point = e.GetPosition(Me)

                ' A drag starts only past 5 pixels on one axis. For example, a press at (10,10)
                ' and a move to (16,12) gives an X distance of 6, so the drag starts, while
                ' (14,14) does not.
                If Math.Abs(currentMouse.X - _lastMouseDown.X) > 5 OrElse Math.Abs(currentMouse.Y - _lastMouseDown.Y) > 5 Then
                    If draggedItem Is Nothing Then
                        ' The row is looked up at the press point, not the current point, so the
                        ' pressed row is dragged even after the pointer has left it. If no row is
                        ' there, the method returns without marking the event handled or calling
                        ' the base method.
                        draggedItem = UIHelper.TryFindFromPoint(Of DataGridRow)(Me, _lastMouseDown)
                        If draggedItem Is Nothing Then Return
                        rowIndex = Items.IndexOf(draggedItem.Item)
                        _isDragged = True
                    End If

                    If Not dragPopup.IsOpen Then
                        'Popup Information
                        If draggedItem IsNot Nothing Then dragPopup.tbPopup.Text = draggedItem.Item.ToString()
                        dragPopup.IsOpen = True
                        ' Editing is blocked while the popup is shown. ResetDrag sets IsReadOnly
                        ' back to False.
                        IsReadOnly = True
                        PlacePopup(currentMouse)
                    End If

                    If draggedItem IsNot Nothing Then
                        ' DoDragDrop blocks until the drop or the cancel. Meanwhile OnDragOver,
                        ' OnDrop and OnQueryContinueDrag run on this grid, and OnDrop sets _target
                        ' and the Move effect that is returned here.
                        If DragDrop.DoDragDrop(Me, draggedItem, DragDropEffects.Move) = DragDropEffects.Move AndAlso _target IsNot Nothing Then
                            ' The target is checked again against the handlers, because the drop
                            ' itself only needs a row under the pointer.
                            If Not Object.Equals(draggedItem, _target) AndAlso OnCheckDropTarget(draggedItem, _target) Then
                                OnDroppedSuccessful(draggedItem, _target)
                            End If
                            ResetDrag()
                        Else
                            ' A drag that did not end in an accepted Move reselects the source
                            ' row, because OnDragOver may have moved the selection to the rows it
                            ' passed over.
                            If draggedItem IsNot Nothing Then draggedItem.IsSelected = True
                            ResetDrag()
                        End If
                    End If
                End If

                ' Once the left button is down, the move is marked handled even when it is still
                ' below the threshold.
                e.Handled = True
            End If
        End If

        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnDragOver(e As DragEventArgs)
        If AllowDragDrop Then
            If canceled Then
                Return
            End If
            Dim currentMouse As Point = e.GetPosition(Me)
            ' The 5-pixel test from OnMouseMove is repeated against the same press origin.
            If Math.Abs(currentMouse.X - _lastMouseDown.X) > 5 OrElse Math.Abs(currentMouse.Y - _lastMouseDown.Y) > 5 Then
                PlacePopup(currentMouse)
                ' The effect defaults to None. Each early Return below keeps None and skips both
                ' Handled and the base call.
                e.Effects = DragDropEffects.None
                If rowIndex < 0 Then Return
                Dim currentDragOverIndex As Integer = GetCurrentRowIndex(AddressOf e.GetPosition)
                ' The rows that are skipped are the source row itself (its index recorded at drag
                ' start) and any point outside every realized row.
                If currentDragOverIndex < 0 OrElse currentDragOverIndex = rowIndex Then Return
                Dim currentDragOverItem As DataGridRow = UIHelper.TryFindFromPoint(Of DataGridRow)(Me, currentMouse)
                ' A row counts as a valid target only if a CheckDropTarget handler set IsValid.
                ' Accepted rows become selected, and a refused row clears the selection of the row
                ' that was last accepted.
                If OnCheckDropTarget(draggedItem, currentDragOverItem) Then
                    e.Effects = DragDropEffects.Move
                    lastDragOverItem = currentDragOverItem
                    If currentDragOverItem IsNot Nothing Then currentDragOverItem.IsSelected = True
                Else
                    If lastDragOverItem IsNot Nothing Then lastDragOverItem.IsSelected = False

                    e.Effects = DragDropEffects.None
                End If
            End If
            e.Handled = True
        End If
        MyBase.OnDragOver(e)
    End Sub

    Protected Overrides Sub OnDrop(e As DragEventArgs)
        If AllowDragDrop Then
            If canceled Then Return
            e.Effects = DragDropEffects.None
            ' The same index guards as in OnDragOver apply, so a drop on the source row or outside
            ' all rows leaves the effect at None.
            If rowIndex < 0 Then Return
            Dim currentDragOverIndex As Integer = GetCurrentRowIndex(AddressOf e.GetPosition)
            If currentDragOverIndex < 0 OrElse currentDragOverIndex = rowIndex Then Return
            Dim dropPos As Point = e.GetPosition(Me)
            Dim targetItem As DataGridRow = UIHelper.TryFindFromPoint(Of DataGridRow)(Me, dropPos)
            If targetItem IsNot Nothing AndAlso draggedItem IsNot Nothing Then
                ' Storing the target and returning Move is what lets OnMouseMove raise
                ' DroppedSuccessful after DoDragDrop returns.
                _target = targetItem
                e.Effects = DragDropEffects.Move
            Else
                If draggedItem IsNot Nothing Then draggedItem.IsSelected = True
                e.Effects = DragDropEffects.None
            End If
            e.Handled = True
        End If
        MyBase.OnDrop(e)
    End Sub

    ''' <summary>
    ''' Compares the pointer, taken relative to the row, with the row's own descendant bounds. A row
    ''' with no container counts as not hit.
    ''' </summary>
    Private Function GetMouseTargetRow(theTarget As Visual, position As GetPosition) As Boolean
        If theTarget Is Nothing Then
            Return False
        End If
        Dim rect As Rect = VisualTreeHelper.GetDescendantBounds(theTarget)
        Dim mousePos As Point = position(CType(theTarget, IInputElement))
        Return rect.Contains(mousePos)
    End Function

#End Region

    Private Function GetRowItem(index As Integer) As DataGridRow
        ' Containers can only be looked up once the generator has finished. ContainerFromIndex can
        ' still give no DataGridRow for items without a realized container, and TryCast then
        ' returns Nothing.
        If ItemContainerGenerator.Status <> GeneratorStatus.ContainersGenerated Then Return Nothing

        If index < 0 Then Return Nothing
        Return TryCast(ItemContainerGenerator.ContainerFromIndex(index), DataGridRow)
    End Function

    ''' <summary>
    ''' Scans all items in order and returns the first row containing the pointer, or -1. For
    ''' example, a pointer over the third realized row returns 2.
    ''' </summary>
    Private Function GetCurrentRowIndex(pos As GetPosition) As Integer
        Dim currentDragOverIndex As Integer = -1
        For i As Integer = 0 To Items.Count - 1
            Dim currentRow As DataGridRow = GetRowItem(i)
            If GetMouseTargetRow(currentRow, pos) Then
                currentDragOverIndex = i
                Exit For
            End If
        Next
        Return currentDragOverIndex
    End Function

    ''' <summary>
    ''' Pointer position relative to the grid at the last left-button press. It is the origin for
    ''' the drag threshold in OnMouseMove and OnDragOver.
    ''' </summary>
    Private _lastMouseDown As Point

    ''' <summary>
    ''' The item to be dragged
    ''' </summary>
    Private draggedItem As DataGridRow

    ''' <summary>
    ''' The item that is the target of the drag and drop operation
    ''' </summary>
    Private _target As DataGridRow

    ''' <summary>
    ''' The last dragOver item
    ''' </summary>
    Private lastDragOverItem As DataGridRow

    ''' <summary>
    ''' Indicates whether the DragDrop operation was canceled
    ''' </summary>
    Private canceled As Boolean

    ''' <summary>
    ''' The Item RowIndex
    ''' </summary>
    Private rowIndex As Integer = -1

#Region "Events"

    ''' <summary>
    ''' Happens when AllowDragDrop changed
    ''' </summary>
    Public Shared ReadOnly AllowDragDropChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("AllowDragDropChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(RowDragDropDataGrid))

    ''' <summary>
    ''' Happens when allowDragDrop changed
    ''' </summary>
    Protected Sub OnAllowDragDropChanged()
        ' Keeps AllowDrop and the scroll-on-drag setting in step with AllowDragDrop before the
        ' change is announced.
        AllowDrop = AllowDragDrop
        DragDropExtension.SetScrollOnDragDrop(Me, AllowDragDrop)

        Dim eventArg = New RoutedEventArgs(AllowDragDropChangedEvent)
        ' The event bubbles from this grid, so any ancestor can handle AllowDragDropChanged.
        Me.RaiseEvent(eventArg)
    End Sub

    Public Custom Event AllowDragDropChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            ' The custom accessors store handlers in the routed event system instead of in a
            ' delegate field.
            Me.AddHandler(AllowDragDropChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(AllowDragDropChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Indicates whether Drop Targets should be checked
    ''' </summary>
    Public Shared ReadOnly CheckDropTargetEvent As RoutedEvent = EventManager.RegisterRoutedEvent("CheckDropTarget", RoutingStrategy.Bubble, GetType(CheckDropTargetRoutedEventHandler), GetType(RowDragDropDataGrid))

    ''' <summary>
    ''' CheckDropTarget event handler
    ''' </summary>
    Protected Overridable Function OnCheckDropTarget(draggedItem As DataGridRow, targetItem As DataGridRow) As Boolean
        ' IsValid starts False, so with no handler that sets it, every target is refused. No Move
        ' effect is shown, and DroppedSuccessful is never raised.
        Dim eventArg = New CheckDropTargetRoutedEventArgs(CheckDropTargetEvent, draggedItem, targetItem)
        Me.RaiseEvent(eventArg)
        ' The value is read after all bubbling handlers have run, so the last handler that writes
        ' IsValid decides.
        Return eventArg.IsValid
    End Function

    Public Custom Event CheckDropTarget As CheckDropTargetRoutedEventHandler
        AddHandler(value As CheckDropTargetRoutedEventHandler)
            Me.AddHandler(CheckDropTargetEvent, value)
        End AddHandler
        RemoveHandler(value As CheckDropTargetRoutedEventHandler)
            Me.RemoveHandler(CheckDropTargetEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As CheckDropTargetRoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Indicates whether the drop operation was successful
    ''' </summary>
    Public Shared ReadOnly DroppedSuccessfulEvent As RoutedEvent = EventManager.RegisterRoutedEvent("DroppedSuccessful", RoutingStrategy.Bubble, GetType(DroppedSuccessfulRoutedEventHandler), GetType(RowDragDropDataGrid))

    ''' <summary>
    ''' DroppedSuccessful event handler
    ''' </summary>
    Protected Overridable Sub OnDroppedSuccessful(draggedItem As DataGridRow, targetItem As DataGridRow)
        ' Raised only after DoDragDrop returned Move, the target differs from the source, and the
        ' second check passed. Any reordering of the items is up to the handlers.
        Dim eventArg = New DroppedSuccessfulRoutedEventArgs(DroppedSuccessfulEvent, draggedItem, targetItem)
        Me.RaiseEvent(eventArg)
    End Sub

    Public Custom Event DroppedSuccessful As DroppedSuccessfulRoutedEventHandler
        AddHandler(value As DroppedSuccessfulRoutedEventHandler)
            Me.AddHandler(DroppedSuccessfulEvent, value)
        End AddHandler
        RemoveHandler(value As DroppedSuccessfulRoutedEventHandler)
            Me.RemoveHandler(DroppedSuccessfulEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As DroppedSuccessfulRoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

End Class
