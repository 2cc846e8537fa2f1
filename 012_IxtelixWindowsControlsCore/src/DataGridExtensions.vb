Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Ixtelix.Data
Imports Ixtelix.Windows.Tools

''' <summary>
''' A set of DataGrid extensions in form of a module
''' </summary>
Public Module DataGridExtensions


  ''' <summary>
  ''' Maps a column's position in DataGrid.Columns (key) to its DisplayIndex (value). Example:
  ''' columns A, B, C displayed as C, A, B give {0→1, 1→2, 2→0}.
  ''' </summary>
  Private NotInheritable Class DgIdxDisplayIdx
    Inherits Dictionary(Of Integer, Integer)

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Reverse lookup by value, scanning all entries. Returns -1 when no column has that display
    ''' index.
    ''' </summary>
    Public Function GetIdxByDisplayIdx(ByVal displayIdx As Integer) As Integer

      ' ContainsValue is checked first because FirstOrDefault on an Integer sequence yields 0 when
      ' nothing matches, which would look like column 0. The check turns that case into -1.
      ' Example with {0→1, 1→2, 2→0}: display index 0 gives key 2.
      If Me.ContainsValue(displayIdx) Then
        Return Me.Where(Function(itm) itm.Value = displayIdx).Select(Function(itm) itm.Key).FirstOrDefault()
      Else
        Return -1
      End If

    End Function

    ''' <summary>
    ''' Forward counterpart of GetIdxByDisplayIdx: a position in Columns gives its DisplayIndex, or
    ''' -1 for an unknown position. With {0→1, 1→2, 2→0}, 1 gives 2.
    ''' </summary>
    Public Function GetDisplayIdxByIdx(ByVal idx As Integer) As Integer

      If Me.ContainsKey(idx) Then
        Return Me.Item(idx)
      Else
        Return -1
      End If

    End Function

  End Class


#Region "Public Extensions"
  ''' <summary>
  ''' Returns the cell at a row position in Items and a column position in Columns, not in display
  ''' order. Negative indexes return Nothing before GetRow's clamping runs, so only a rowIndex that
  ''' is too large is moved onto the last row.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function GetCell(dataGrid As DataGrid, rowIndex As Integer, columnIndex As Integer) As DataGridCell
    If dataGrid Is Nothing Then Return Nothing
    If rowIndex < 0 Then Return Nothing
    If columnIndex < 0 Then Return Nothing
    Dim dgRow As DataGridRow = GetRow(dataGrid, rowIndex)
    If dgRow Is Nothing Then Return Nothing
    ' The cells presenter is found in the row's visual tree, and its generator holds one container
    ' per column position.
    Dim presenter As DataGridCellsPresenter = UIHelper.GetVisualChild(Of DataGridCellsPresenter)(dgRow)
    If presenter Is Nothing Then Return Nothing
    Dim dgCell As DataGridCell = Nothing

    dgCell = DirectCast(presenter.ItemContainerGenerator.ContainerFromIndex(columnIndex), DataGridCell)

    ' A virtualized column has no container yet. UpdateLayout and ScrollIntoView for this row and
    ' column let the presenter generate one, and the lookup is retried once; it can still give
    ' Nothing. Columns(columnIndex) is indexed directly here, so columnIndex must be below
    ' Columns.Count.
    If dgCell Is Nothing Then
      dataGrid.UpdateLayout()
      dataGrid.ScrollIntoView(dgRow.Item, dataGrid.Columns(columnIndex))
      dgCell = DirectCast(presenter.ItemContainerGenerator.ContainerFromIndex(columnIndex), DataGridCell)
    End If

    Return dgCell
  End Function


  <Runtime.CompilerServices.Extension>
  Public Function GetRow(dataGrid As DataGrid, rowIndex As Integer) As DataGridRow
    If dataGrid Is Nothing Then Return Nothing
    If dataGrid.Items.Count <= 0 Then Return Nothing
    ' Out-of-range indexes are clamped: with 5 items, -2 becomes 0 and 9 becomes 4.
    If rowIndex < 0 Then rowIndex = 0
    If rowIndex >= dataGrid.Items.Count Then rowIndex = dataGrid.Items.Count - 1

    Dim row As DataGridRow = DirectCast(dataGrid.ItemContainerGenerator.ContainerFromIndex(rowIndex), DataGridRow)
    ' A virtualized row has no container. After a layout pass and scrolling to the item, the
    ' lookup is tried once more.
    If row Is Nothing Then
      dataGrid.UpdateLayout()
      dataGrid.ScrollIntoView(dataGrid.Items(rowIndex))
      row = DirectCast(dataGrid.ItemContainerGenerator.ContainerFromIndex(rowIndex), DataGridRow)
    End If
    Return row
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function GetEditingRow(dataGrid As DataGrid) As DataGridRow
    ' The selected row is checked first as the likely editor; the loop then scans the rest and
    ' skips sIdx. Rows without a generated container give Nothing and are passed over.
    Dim sIdx As Integer = dataGrid.SelectedIndex
    If (sIdx >= 0) Then
      Dim row As DataGridRow = GetContainerFromIndex(Of DataGridRow)(dataGrid, sIdx)
      If row IsNot Nothing AndAlso row.IsEditing Then
        Return row
      End If
    End If
    For i As Integer = 0 To dataGrid.Items.Count - 1
      If i <> sIdx Then
        Dim row As DataGridRow = GetContainerFromIndex(Of DataGridRow)(dataGrid, i)
        If row IsNot Nothing AndAlso row.IsEditing Then
          Return row
        End If
      End If
    Next
    Return Nothing
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function FindEmptyRow(dataGrid As DataGrid) As Boolean
    If dataGrid Is Nothing Then Return Nothing
    ' The first item whose IsEmptyRow is True is selected and scrolled to, and editing is started
    ' on its first editable cell. True is returned even if that focusing step fails.
    For Each dataItem As DataRowObject In dataGrid.Items
      If dataItem.IsEmptyRow() Then
        dataGrid.SelectedItem = dataItem
        dataGrid.ScrollIntoView(dataItem)
        Call TrySetFocusAndSelectCell(dataGrid)
        Return True
      End If
    Next
    Return False
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function TrySetFocusCell(dataGrid As DataGrid) As Boolean
    ' In these Boolean overloads, returning Nothing yields False.
    If dataGrid Is Nothing Then Return Nothing
    ' Defaults are column 0 with read-only cells allowed.
    Return TrySetFocusCell(dataGrid, 0)
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function TrySetFocusCell(dataGrid As DataGrid, columnIndex As Integer) As Boolean
    If dataGrid Is Nothing Then Return Nothing
    Return TrySetFocusCell(dataGrid, columnIndex, True)
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function TrySetFocusCell(dataGrid As DataGrid, canSelectReadOnly As Boolean) As Boolean
    If dataGrid Is Nothing Then Return Nothing
    Return TrySetFocusCell(dataGrid, 0, canSelectReadOnly)
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function TrySetFocusCell(dataGrid As DataGrid, columnIndex As Integer, canSelectReadOnly As Boolean) As Boolean
    If dataGrid Is Nothing Then Return Nothing

    If columnIndex < 0 Then columnIndex = 0

    ' The display-order map lets the loop below visit columns in the order the user sees them.
    Dim ddi As DgIdxDisplayIdx = GetIdxDisplayIdxList(dataGrid)

    ' idx runs as a display index from 0 up to the count of columns minus one.
    For idx As Integer = 0 To dataGrid.Columns.Count - 1

      ' Display index is mapped back to position in Columns, which columnIndex and GetCell are
      ' compared with here.
      Dim realIdx As Integer = ddi.GetIdxByDisplayIdx(idx)
      ' Only columns at or after columnIndex in Columns order qualify, but they are tried in
      ' display order. Example: A, B, C shown as C, A, B with columnIndex 1: display 0 maps to 2
      ' (C) and is tried first; display 1 maps to 0 (A) and is skipped; display 2 maps to 1 (B).
      If realIdx >= columnIndex Then
        ' Cells always come from the selected row. With SelectedIndex -1, GetCell returns Nothing
        ' for every column, so the result is False.
        Dim dgCell As DataGridCell = GetCell(dataGrid, dataGrid.SelectedIndex, realIdx)
        If dgCell IsNot Nothing Then
          If canSelectReadOnly OrElse Not dgCell.IsReadOnly Then
            ' Both calls are made so that the cell gets focus and also keyboard focus.
            dgCell.Focus()
            Keyboard.Focus(dgCell)
            Return True
          End If
        End If
      End If

    Next

    Return False

  End Function

  <Runtime.CompilerServices.Extension>
  Public Function TrySetFocusAndSelectCell(dataGrid As DataGrid) As Boolean
    If dataGrid Is Nothing Then Return Nothing
    Return TrySetFocusAndSelectCell(dataGrid, 0)
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function TrySetFocusAndSelectCell(dataGrid As DataGrid, columnIndex As Integer) As Boolean
    If dataGrid Is Nothing Then Return Nothing
    ' Read-only cells are refused here, so BeginEdit only runs once an editable cell is current.
    If TrySetFocusCell(dataGrid, columnIndex, False) Then
      dataGrid.BeginEdit()
      Return True
    End If
    Return False
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function TryFocusToFirstCell(dataGrid As DataGrid) As Boolean
    If dataGrid Is Nothing Then Return Nothing
    If dataGrid.CurrentColumn Is Nothing Then Return False
    ' Wrap-around only happens on the last row when the current column's DisplayIndex equals the
    ' last tab-stop column's DisplayIndex. A -1 from GetLastTabstopableCell never equals a
    ' DisplayIndex, so the result is False.
    If dataGrid.SelectedIndex = dataGrid.Items.Count - 1 AndAlso dataGrid.CurrentColumn.DisplayIndex = GetLastTabstopableCell(dataGrid) Then
      ' GetFirstTabstopableCell returns a position in Columns, which is what GetCell takes. A -1
      ' makes GetCell return Nothing.
      Dim dgCell As DataGridCell = GetCell(dataGrid, dataGrid.SelectedIndex, GetFirstTabstopableCell(dataGrid))
      If dgCell IsNot Nothing Then
        dgCell.Focus()
        Keyboard.Focus(dgCell)
        Return True
      End If
    End If
    Return False
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function IsEditing(dataGrid As DataGrid) As Boolean
    ' True when any row that has a generated container is in edit mode.
    Return GetEditingRow(dataGrid) IsNot Nothing
  End Function

#End Region

#Region "Private Helpers"
  ''' <summary>
  ''' Nothing when no container is generated for the index. A container of another type throws on
  ''' the cast.
  ''' </summary>
  Private Function GetContainerFromIndex(Of TContainer As DependencyObject)(itemsControl As ItemsControl, index As Integer) As TContainer
    Return DirectCast(CObj(itemsControl.ItemContainerGenerator.ContainerFromIndex(index)), TContainer)
  End Function

  ''' <summary>
  ''' Walks visible columns in reverse Columns order and returns the DisplayIndex of the first
  ''' tab-stop cell. Returns -1 if none, or as soon as a cell can't be obtained.
  ''' </summary>
  Private Function GetLastTabstopableCell(dataGrid As DataGrid) As Integer
    Dim sColl As IEnumerable(Of System.Windows.Controls.DataGridColumn) = dataGrid.Columns.Where(Function(itm) itm.Visibility = Visibility.Visible)
    For Each column As System.Windows.Controls.DataGridColumn In sColl.Reverse()
      ' IndexOf turns the column into its Columns position for GetCell. Cells are taken from the
      ' selected row.
      Dim dgCell As DataGridCell = GetCell(dataGrid, dataGrid.SelectedIndex, dataGrid.Columns.IndexOf(column))
      If dgCell Is Nothing Then
        Return -1
      ElseIf dgCell.IsTabStop Then
        Return column.DisplayIndex
      End If
    Next
    Return -1
  End Function

  ''' <summary>
  ''' Mirrors GetLastTabstopableCell, walking visible columns forward in Columns order. It returns
  ''' the column's position in Columns rather than its DisplayIndex, or -1 when no tab-stop cell is
  ''' found or a cell can't be obtained.
  ''' </summary>
  Private Function GetFirstTabstopableCell(dataGrid As DataGrid) As Integer
    Dim sColl As IEnumerable(Of System.Windows.Controls.DataGridColumn) = dataGrid.Columns.Where(Function(itm) itm.Visibility = Visibility.Visible)
    For Each column As System.Windows.Controls.DataGridColumn In sColl
      Dim dgCell As DataGridCell = GetCell(dataGrid, dataGrid.SelectedIndex, dataGrid.Columns.IndexOf(column))
      If dgCell Is Nothing Then
        Return -1
      ElseIf dgCell.IsTabStop Then
        Return dataGrid.Columns.IndexOf(column)
      End If
    Next
    Return -1
  End Function

  ''' <summary>
  ''' Rebuilt on every call, so it reflects columns reordered since the last call.
  ''' </summary>
  Private Function GetIdxDisplayIdxList(dataGrid As DataGrid) As DgIdxDisplayIdx
    If dataGrid Is Nothing Then Return Nothing
    Dim dict As New DgIdxDisplayIdx
    Dim idx As Integer = -1
    ' The counter starts at -1 so that each column's key is its position in Columns. Columns A, B,
    ' C with display indexes 1, 2, 0 give {0→1, 1→2, 2→0}.
    For Each col As System.Windows.Controls.DataGridColumn In dataGrid.Columns
      idx += 1
      dict.Add(idx, col.DisplayIndex)
    Next

    Return dict

  End Function


#End Region

End Module
