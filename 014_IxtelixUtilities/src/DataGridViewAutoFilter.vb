' Extends DataGridView so that each added column with a non-null Column gets its header cell
' wrapped in DataGridViewAutoFilterColumnHeaderCell; a null argument throws.
Imports System.Windows.Forms

Public Class DataGridViewAutoFilter

    Inherits DataGridView

    Protected Overrides Sub OnColumnAdded(ByVal e As DataGridViewColumnEventArgs)


        If e Is Nothing Then
            Throw New ArgumentNullException("e")

        End If

        If (Not (e.Column Is Nothing)) Then
            'Replace the HeaderCell with a custom implementation.
            e.Column.HeaderCell = New DataGridViewAutoFilterColumnHeaderCell(e.Column.HeaderCell)
        End If
        MyBase.OnColumnAdded(e)
    End Sub
End Class
