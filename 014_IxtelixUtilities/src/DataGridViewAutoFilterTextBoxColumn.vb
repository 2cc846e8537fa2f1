' Column whose cell template is a DataGridViewAutoFilterTextBoxCell.
Imports System.Windows.Forms

Public Class DataGridViewAutoFilterTextBoxColumn

    Inherits DataGridViewColumn

    Public Sub New()
        MyBase.New(New DataGridViewAutoFilterTextBoxCell())

    End Sub

End Class
