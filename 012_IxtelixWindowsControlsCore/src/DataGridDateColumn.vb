' A DataGrid column that shows its bound value in a TextBlock and edits it in a DatePicker. The
' shared constructor registers lazily built, sealed default styles for both elements. In display
' mode, the cell's PreviewKeyDown handler starts an edit on keys that
' DataGridHelper.KeyCanActivateEditMode accepts. While editing, Escape and Enter in the picker's
' text box cancel or commit through DataGridOwner. PrepareCellForEdit returns the original
' SelectedDate, which the DataGrid hands back to CancelCellEdit. Handlers go through
' WeakEventManager, so the cells and pickers raising the events do not keep the column alive.
Imports System.ComponentModel
Imports System.Windows.Markup
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls

Public Class DataGridDateColumn
  Inherits DataGridBoundColumn

  ''' <summary>
  ''' Last SelectedDate captured by PrepareCellForEdit.
  ''' </summary>
  Private uneditedValue As Object

#Region " DefaultEditingElementStyle (Read-Only Dependency Property) "
  Private Shared _defaultEditingElementStyle As Style
  ''' <summary>
  ''' Built on first access and sealed, so a single immutable instance can be shared by every column
  ''' of this type. The stretch alignment and zero border let the picker fill the cell.
  ''' </summary>
  Public Shared ReadOnly Property DefaultEditingElementStyle() As Style
    Get
      If _defaultEditingElementStyle Is Nothing Then

        Dim style As New Style(GetType(DatePicker))
        style.Setters.Add(New Setter(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Stretch))
        style.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Top))
        style.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0)))
        'This setter will allow the TextBox to inherit the Cell's padding (The is necessary for the error template to fit properly)
        style.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(0)))
        style.Setters.Add(New Setter(DatePicker.IsTodayHighlightedProperty, True))
        style.Seal()
        _defaultEditingElementStyle = style

      End If
      Return _defaultEditingElementStyle
    End Get
  End Property
#End Region

#Region " DefaultElementStyle (Read-Only Dependency Property) "
  Private Shared _defaultElementStyle As Style
  ''' <summary>
  ''' Built on first access and sealed. The 2-unit left and right margin keeps display text off the
  ''' cell border.
  ''' </summary>
  Public Shared ReadOnly Property DefaultElementStyle() As Style
    Get
      If _defaultElementStyle Is Nothing Then

        Dim style As New Style(GetType(TextBlock))
        'This setter will take into account the cell padding. Otherwise the text will directly touch the border
        style.Setters.Add(New Setter(FrameworkElement.MarginProperty, New Thickness(2, 0, 2, 0)))
        style.Seal()
        _defaultElementStyle = style

      End If
      Return _defaultElementStyle
    End Get
  End Property
#End Region

  ''' <summary>
  ''' Makes the default styles the metadata defaults for this type, so a column with no ElementStyle
  ''' or EditingElementStyle set still uses them. Reading the properties here builds both styles
  ''' once.
  ''' </summary>
  Shared Sub New()
    DataGridBoundColumn.ElementStyleProperty.OverrideMetadata(GetType(DataGridDateColumn), New FrameworkPropertyMetadata(DefaultElementStyle))
    DataGridBoundColumn.EditingElementStyleProperty.OverrideMetadata(GetType(DataGridDateColumn), New FrameworkPropertyMetadata(DefaultEditingElementStyle))
  End Sub

#Region "DataGridColumn overrides and helper methods"

  ''' <summary>
  ''' The DataGrid passes in the value that PrepareCellForEdit returned. Text and SelectedDate are
  ''' both reset so that the visible text and the selection agree. A Nothing value clears both.
  ''' </summary>
  Protected Overrides Sub CancelCellEdit(ByVal editingElement As FrameworkElement, ByVal uneditedValue As Object)

    DataGridHelper.CacheFlowDirection(editingElement, TryCast(editingElement?.Parent, DataGridCell))

    Dim dp As DatePicker = TryCast(editingElement, DatePicker)
    If dp IsNot Nothing Then
      'if cancel is called, bring back the original value to the WPF Calendar control
      dp.Text = uneditedValue
      dp.SelectedDate = uneditedValue
    End If


    MyBase.CancelCellEdit(editingElement, uneditedValue)
  End Sub

  Protected Overrides Function CommitCellEdit(ByVal editingElement As FrameworkElement) As Boolean
    ' DataGridHelper.CacheFlowDirection runs before the base commit, the same step CancelCellEdit
    ' takes.
    DataGridHelper.CacheFlowDirection(editingElement, TryCast(editingElement?.Parent, DataGridCell))
    Return MyBase.CommitCellEdit(editingElement)
  End Function

  ''' <summary>
  ''' Creates a fresh DatePicker for each edit. It gets EditingElementStyle with no fallback to
  ''' ElementStyle, and its SelectedDate is bound to the column's Binding.
  ''' </summary>
  Protected Overrides Function GenerateEditingElement(ByVal cell As DataGridCell, ByVal dataItem As Object) As FrameworkElement

    Dim dp As New DatePicker()
    ApplyStyle(True, False, dp)
    ApplyBinding(dp, datepicker.SelectedDateProperty)
    DataGridHelper.RestoreFlowDirection(dp, cell)

    'Prevent duplicate registrations
    RemoveCellHandler(cell)

    ' The picker's PreviewKeyDown uses the same handler as the display cell, and its first branch
    ' applies only to keys typed in the picker's text box.
    WeakEventManager(Of DatePicker, KeyEventArgs).AddHandler(dp, "PreviewKeyDown", AddressOf Cell_PreviewKeyDown)
    ' Marks Escape as handled at the KeyDown stage so it stops routing past the picker.
    WeakEventManager(Of DatePicker, KeyEventArgs).AddHandler(dp, "KeyDown", AddressOf dp_KeyDown)

    Return dp

  End Function


  ''' <summary>
  ''' The display TextBlock binds Text to the column's Binding. The cell handler is re-added here
  ''' because GenerateEditingElement removed it when editing began.
  ''' </summary>
  Protected Overrides Function GenerateElement(ByVal cell As DataGridCell, ByVal dataItem As Object) As FrameworkElement
    Dim tb As New TextBlock()
    ApplyStyle(False, False, tb)
    ApplyBinding(tb, TextBlock.TextProperty)
    DataGridHelper.RestoreFlowDirection(tb, cell)
    AddCellHandler(cell)
    Return tb
  End Function

  Private Sub AddCellHandler(ByVal cell As DataGridCell)
    If cell IsNot Nothing Then
      WeakEventManager(Of DataGridCell, KeyEventArgs).AddHandler(cell, "PreviewKeyDown", AddressOf Cell_PreviewKeyDown)
    End If
  End Sub
  Private Sub RemoveCellHandler(ByVal cell As DataGridCell)
    'Prevent duplicate registrations
    If cell IsNot Nothing Then
      WeakEventManager(Of DataGridCell, KeyEventArgs).RemoveHandler(cell, "PreviewKeyDown", AddressOf Cell_PreviewKeyDown)
    End If
  End Sub


  'Event handler to reject edit mode on [Escape] and manage other keys
  Private Sub Cell_PreviewKeyDown(sender As Object, e As KeyEventArgs)
    ' OriginalSource is the text box inside the picker and Source is the picker, so the key was
    ' typed into the date text. Enter is not marked handled, so it keeps routing after the commit
    ' with exitEditingMode True.
    If TypeOf e.OriginalSource Is TextBox AndAlso TypeOf e.Source Is DatePicker Then
      If e.Key = Key.Escape Then
        e.Handled = True
        If DataGridOwner IsNot Nothing Then DataGridOwner.CancelEdit(DataGridEditingUnit.Cell)
      ElseIf e.Key = Key.Enter Then
        If DataGridOwner IsNot Nothing Then DataGridOwner.CommitEdit(DataGridEditingUnit.Cell, True)
      End If
    End If
    ' The key reached the cell itself, which happens in display mode.
    If TypeOf e.OriginalSource Is DataGridCell Then
      If DataGridHelper.KeyCanActivateEditMode(e) Then
        BeginCellEdit(TryCast(e.OriginalSource, DataGridCell))
      End If
    End If
  End Sub

  Private Sub dp_KeyDown(sender As Object, e As KeyEventArgs)
    'Avoid deselecting the cell on [Escape]
    If TypeOf e.OriginalSource Is TextBox AndAlso TypeOf e.Source Is DatePicker Then
      If e.Key = Key.Escape Then
        e.Handled = True
      End If
    End If
  End Sub

  ''' <summary>
  ''' Returns False for a missing, read-only or already-editing cell. It also returns False when
  ''' DataGridOwner is Nothing, because the ?. gives Nothing and the If treats that as False.
  ''' Otherwise it returns the result of DataGridOwner.BeginEdit.
  ''' </summary>
  Private Function BeginCellEdit(ByVal cell As DataGridCell) As Boolean
    If cell IsNot Nothing Then
      'If the cell is set to ReadOnly, bail
      If cell.IsReadOnly Then Return False

      'If the cell is already in edit mode, there's nothing more to do
      If cell.IsEditing Then Return False

      'Otherwise, optimistically begin an edit.  If that fails, the return value will inform the cell to not enter edit mode
      If Not DataGridOwner?.IsReadOnly Then Return DataGridOwner.BeginEdit
    End If

    Return False

  End Function

  ''' <summary>
  ''' Returns Nothing when the editing element is not a DatePicker. Otherwise it returns the current
  ''' SelectedDate as the value to restore on cancel.
  ''' </summary>
  Protected Overrides Function PrepareCellForEdit(ByVal editingElement As FrameworkElement, ByVal editingEventArgs As RoutedEventArgs) As Object
    Dim dp As DatePicker = TryCast(editingElement, DatePicker)

    If dp Is Nothing Then Return Nothing
    ' The calendar opens on today's month whatever date is selected.
    dp.DisplayDate = Date.Today
    dp.Focus()

    Dim uneditedValue As Object = GetDatePickerValue(dp)
    Me.uneditedValue = uneditedValue
    Return uneditedValue

  End Function

  Private Function GetDatePickerValue(ByVal dp As DatePicker) As Object
    Return dp.SelectedDate
  End Function

#End Region

#Region "Style and binding helpers"

  ''' <summary>
  ''' Assigns a style only when one was picked, so an element with no column style keeps its default
  ''' look.
  ''' </summary>
  Private Sub ApplyStyle(ByVal isEditing As Boolean, ByVal defaultToElementStyle As Boolean, ByVal element As FrameworkElement)
    Dim style As Style = PickStyle(isEditing, defaultToElementStyle)
    If style IsNot Nothing Then
      element.Style = style
    End If
  End Sub

  ''' <summary>
  ''' For example, with isEditing True, defaultToElementStyle True and no EditingElementStyle, the
  ''' result is ElementStyle. Both callers pass False, so the fallback never applies here.
  ''' </summary>
  Private Function PickStyle(ByVal isEditing As Boolean, ByVal defaultToElementStyle As Boolean) As Style
    Dim style As Style = If(isEditing, EditingElementStyle, ElementStyle)
    If isEditing AndAlso defaultToElementStyle AndAlso style Is Nothing Then
      style = ElementStyle
    End If
    Return style
  End Function

  ''' <summary>
  ''' Clears the binding when the column has none, so no earlier binding is left on the target.
  ''' </summary>
  Private Sub ApplyBinding(ByVal target As DependencyObject, ByVal [property] As DependencyProperty)
    Dim binding As BindingBase = Me.Binding
    If binding IsNot Nothing Then
      BindingOperations.SetBinding(target, [property], binding)
    Else
      BindingOperations.ClearBinding(target, [property])
    End If
  End Sub

#End Region
End Class
