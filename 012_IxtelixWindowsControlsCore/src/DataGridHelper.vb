Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Ixtelix.Windows.Tools

''' <summary>
''' Helpers for own DataGrid columns, after WPF's internal DataGridHelper (not public there).
''' </summary>
Public Module DataGridHelper

  ''' <summary>
  ''' Keeps the FlowDirection set on an editing element on its cell, so the element generated next
  ''' for that cell gets it back (RestoreFlowDirection).
  ''' </summary>
  Private ReadOnly FlowDirectionCacheProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("FlowDirectionCache", GetType(FlowDirection), GetType(DataGridHelper))

  Public Sub CacheFlowDirection(element As FrameworkElement, cell As DataGridCell)
    If element Is Nothing OrElse cell Is Nothing Then Return
    Dim flowDirection As Object = element.ReadLocalValue(FrameworkElement.FlowDirectionProperty)
    If flowDirection IsNot DependencyProperty.UnsetValue Then
      cell.SetValue(FlowDirectionCacheProperty, flowDirection)
    End If
  End Sub

  Public Sub RestoreFlowDirection(element As FrameworkElement, cell As DataGridCell)
    If element Is Nothing OrElse cell Is Nothing Then Return
    Dim flowDirection As Object = cell.ReadLocalValue(FlowDirectionCacheProperty)
    If flowDirection IsNot DependencyProperty.UnsetValue Then
      element.SetValue(FrameworkElement.FlowDirectionProperty, flowDirection)
    End If
  End Sub

  ''' <summary>
  ''' True for keys that start editing a cell that is not in edit mode: F2 and typing keys
  ''' (letters, digits, space, backspace) without Ctrl or Alt.
  ''' </summary>
  Public Function KeyCanActivateEditMode(e As KeyEventArgs) As Boolean
    If e Is Nothing OrElse e.Handled Then Return False
    If (Keyboard.Modifiers And (ModifierKeys.Control Or ModifierKeys.Alt)) <> ModifierKeys.None Then Return False
    Return e.Key = Key.F2 OrElse UIHelper.IsLetterOrDigit(e.Key)
  End Function

  ''' <summary>
  ''' The XPath or else the property path of a binding; Nothing without a binding or path.
  ''' </summary>
  Public Function GetPathFromBinding(binding As Binding) As String
    If binding Is Nothing Then Return Nothing
    If Not String.IsNullOrEmpty(binding.XPath) Then Return binding.XPath
    If binding.Path IsNot Nothing Then Return binding.Path.Path
    Return Nothing
  End Function

  ''' <summary>
  ''' Hands a column property on to the same property of a cell's content element. A column value
  ''' left at its default is cleared on the element, so the element's own default or style applies.
  ''' </summary>
  Public Sub SyncColumnProperty(column As DependencyObject, content As DependencyObject, contentProperty As DependencyProperty, columnProperty As DependencyProperty)
    If column Is Nothing OrElse content Is Nothing Then Return
    If DependencyPropertyHelper.GetValueSource(column, columnProperty).BaseValueSource = BaseValueSource.Default Then
      content.ClearValue(contentProperty)
    Else
      content.SetValue(contentProperty, column.GetValue(columnProperty))
    End If
  End Sub

  ''' <summary>
  ''' True when the binding (or, for a PriorityBinding, one of its bindings) is one way.
  ''' </summary>
  Public Function IsOneWay(bindingBase As BindingBase) As Boolean
    Dim binding As Binding = TryCast(bindingBase, Binding)
    If binding IsNot Nothing Then Return binding.Mode = BindingMode.OneWay
    Dim multiBinding As MultiBinding = TryCast(bindingBase, MultiBinding)
    If multiBinding IsNot Nothing Then Return multiBinding.Mode = BindingMode.OneWay
    Dim priorityBinding As PriorityBinding = TryCast(bindingBase, PriorityBinding)
    If priorityBinding IsNot Nothing Then Return priorityBinding.Bindings.Any(Function(itm) IsOneWay(itm))
    Return False
  End Function

End Module
