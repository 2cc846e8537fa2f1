Partial Class DashBoardControl
    Inherits System.Windows.Controls.UserControl

End Class
