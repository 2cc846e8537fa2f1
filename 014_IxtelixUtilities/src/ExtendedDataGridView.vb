' Makes Tab and Shift+Tab move to the next or previous visible, writable cell in on-screen column
' order. Movement continues into the following or preceding row and wraps around the ends of the
' grid. Both key hooks send Tab to ProcessLeftKey or ProcessRightKey, which share
' ProcessLeftRightKey. The two index helpers translate between a column's Index and its
' DisplayIndex, so reordered columns are walked in the order they are shown.
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class ExtendedDataGridView

    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        ' The mask strips modifier bits, so Shift+Tab is still recognised as Tab; Shift then
        ' chooses the direction.
        If (keyData And Keys.KeyCode) = Keys.Tab Then
            If (keyData And Keys.Shift) = Keys.Shift Then
                Return ProcessLeftKey(keyData)
            End If
            Return ProcessRightKey(keyData)
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Protected Overrides Function ProcessDataGridViewKey(ByVal e As KeyEventArgs) As Boolean
        If e.KeyCode = Keys.Tab Then
            Return If(e.Shift, ProcessLeftKey(e.KeyData), ProcessRightKey(e.KeyData))
        End If
        Return MyBase.ProcessDataGridViewKey(e)
    End Function

    Public Function ProcessLeftKey(ByVal keyData As Keys) As Boolean
        Return ProcessLeftRightKey(keyData, True)
    End Function

    Public Function ProcessRightKey(ByVal keyData As Keys) As Boolean
        Return ProcessLeftRightKey(keyData, False)
    End Function

    Private Function ProcessLeftRightKey(ByVal keyData As Keys, shiftPressed As Boolean) As Boolean
        Dim i As Integer

        ' Each pass scans one row, starting at the display position next to the current cell. If
        ' the scan fails, the row changes and d is set just outside the column range, so the next
        ' scan covers the whole row.
        If (keyData And Keys.KeyCode) = Keys.Tab AndAlso CurrentCell IsNot Nothing Then

            Dim r As Integer = CurrentCell.RowIndex
            Dim c As Integer = CurrentCell.ColumnIndex
            Dim d = GetDisplayIndexByColumnIndex(c)
            Dim x As Integer = -1
            Dim rowsChecked As Integer = 0

            While x < 0
                Dim [from] As Integer
                Dim [to] As Integer
                Dim [step] As Integer

                If shiftPressed Then
                    [from] = d - 1
                    [to] = 0
                    [step] = -1
                Else
                    [from] = d + 1
                    [to] = Columns.Count - 1
                    [step] = 1
                End If

                For i = [from] To [to] Step [step]
                    c = GetColumnIndexByDisplayIndex(i)
                    If Rows(r).Cells(c).Visible AndAlso Not Rows(r).Cells(c).ReadOnly Then
                        x = c
                        Exit While
                    End If
                Next

                If x < 0 Then
                    rowsChecked += 1
                    ' Gives up after Rows.Count+1 failed rows, so a grid with no visible writable
                    ' cell cannot loop forever. The start row is scanned again last, which reaches
                    ' the cells before the current one.
                    If rowsChecked > Rows.Count Then
                        Exit While
                    End If
                    If shiftPressed Then
                        r -= 1
                        d = Columns.Count
                    Else
                        r += 1
                        d = -1
                    End If
                End If

                ' Wraps across the ends of the grid. For example, Tab from the last display column
                ' of the last row resets to row 0 with d=-1, so scanning starts at display index
                ' 0.
                If r > Rows.Count - 1 Then
                    r = 0
                    d = -1
                ElseIf r < 0 Then
                    r = Rows.Count - 1
                    d = Columns.Count
                End If

            End While

            If x >= 0 AndAlso r < Rows.Count Then
                CurrentCell = Rows(r).Cells(x)
                Return True
            End If
        End If

        ' When no target cell is found or the key is not Tab, the key goes to the base right-key
        ' handling.
        Return MyBase.ProcessRightKey(keyData)
    End Function

    Private Function GetDisplayIndexByColumnIndex(columnIndex As Integer) As Integer
        Return If(columnIndex < 0, -1, Columns(columnIndex).DisplayIndex)
    End Function

    Private Function GetColumnIndexByDisplayIndex(displayIndex As Integer) As Integer
        If displayIndex < 0 Then
            Return -1
        End If
        For Each column As DataGridViewColumn In Columns
            If column.DisplayIndex = displayIndex Then
                Return column.Index
            End If
        Next
        Return -1
    End Function

End Class
