Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Column header cell with a drop-down button listing the column's values. Picking one filters the
''' grid's BindingSource on that value, "(Alle)" removes the filter.
''' </summary>
Public Class DataGridViewAutoFilterColumnHeaderCell
    Inherits DataGridViewColumnHeaderCell

    Private Const ButtonSize As Integer = 16
    Private Const AllText As String = "(Alle)"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Takes over the settings of the header cell it replaces.
    ''' </summary>
    Public Sub New(ByVal oldHeaderCell As DataGridViewColumnHeaderCell)
        If oldHeaderCell Is Nothing Then
            Throw New ArgumentNullException("oldHeaderCell")
        End If
        Me.ContextMenuStrip = oldHeaderCell.ContextMenuStrip
        Me.ErrorText = oldHeaderCell.ErrorText
        Me.Tag = oldHeaderCell.Tag
        Me.ToolTipText = oldHeaderCell.ToolTipText
        Me.Value = oldHeaderCell.Value
        Me.ValueType = oldHeaderCell.ValueType
        If oldHeaderCell.HasStyle Then
            Me.Style = oldHeaderCell.Style
        End If
    End Sub

    Private Shared Function GetButtonBounds(ByVal cellBounds As Rectangle) As Rectangle
        Return New Rectangle(cellBounds.Right - ButtonSize - 2, cellBounds.Top + (cellBounds.Height - ButtonSize) \ 2, ButtonSize, ButtonSize)
    End Function

    Protected Overrides Sub Paint(ByVal graphics As Graphics, ByVal clipBounds As Rectangle, ByVal cellBounds As Rectangle, ByVal rowIndex As Integer, ByVal cellState As DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As DataGridViewCellStyle, ByVal advancedBorderStyle As DataGridViewAdvancedBorderStyle, ByVal paintParts As DataGridViewPaintParts)
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
        If (paintParts And DataGridViewPaintParts.ContentForeground) <> 0 Then
            ControlPaint.DrawComboButton(graphics, GetButtonBounds(cellBounds), ButtonState.Normal)
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As DataGridViewCellMouseEventArgs)
        ' e.X is relative to the cell; only a click on the drop-down button opens the list.
        If DataGridView IsNot Nothing AndAlso OwningColumn IsNot Nothing AndAlso e.X >= OwningColumn.Width - ButtonSize - 2 Then
            ShowDropDown()
        Else
            MyBase.OnMouseDown(e)
        End If
    End Sub

    ''' <summary>
    ''' Lists "(Alle)" and the distinct values shown in this column.
    ''' </summary>
    Public Sub ShowDropDown()
        Dim source As BindingSource = TryCast(DataGridView.DataSource, BindingSource)
        If source Is Nothing OrElse Not source.SupportsFiltering Then
            Return
        End If

        Dim values As New SortedSet(Of String)
        For Each row As DataGridViewRow In DataGridView.Rows
            If Not row.IsNewRow Then
                values.Add(Convert.ToString(row.Cells(ColumnIndex).Value, Globalization.CultureInfo.CurrentCulture))
            End If
        Next

        Dim menu As New ContextMenuStrip()
        menu.Items.Add(AllText)
        For Each v As String In values
            menu.Items.Add(v)
        Next
        AddHandler menu.ItemClicked, Sub(sender As Object, e As ToolStripItemClickedEventArgs)
                                         ApplyFilter(source, If(e.ClickedItem Is menu.Items(0), Nothing, e.ClickedItem.Text))
                                     End Sub
        Dim rect As Rectangle = DataGridView.GetCellDisplayRectangle(ColumnIndex, -1, False)
        menu.Show(DataGridView, rect.Left, rect.Bottom)
    End Sub

    ''' <summary>
    ''' Filters the data source on the given value of this column's data property; Nothing removes
    ''' the filter.
    ''' </summary>
    Public Sub ApplyFilter(ByVal source As BindingSource, ByVal value As String)
        If value Is Nothing Then
            source.RemoveFilter()
        Else
            source.Filter = "[" & OwningColumn.DataPropertyName & "] = '" & value.Replace("'", "''") & "'"
        End If
    End Sub

End Class
