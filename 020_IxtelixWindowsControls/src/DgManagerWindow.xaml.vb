''' <summary>
''' Dialog around DataGridManagerControl that EntityDataGridWithDgMngr opens on a right click on a
''' column header. Its DataContext is the grid's DgSetting; ctrlDgManager.DgSetting holds the
''' setting shown when the window closed.
''' </summary>
Partial Public Class DgManagerWindow

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
