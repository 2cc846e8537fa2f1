' Code-behind for a WPF user control; its constructor loads the XAML-defined layout.
Imports System.Windows.Controls

Partial Public Class DumpInfoControl
    Inherits UserControl

    Public Sub New()

        InitializeComponent()

    End Sub

End Class
