Imports System.Windows.Forms

''' <summary>
''' Text box cell of a DataGridViewAutoFilterTextBoxColumn; the filtering is done by the column's
''' header cell.
''' </summary>
Public Class DataGridViewAutoFilterTextBoxCell
    Inherits DataGridViewTextBoxCell

End Class
