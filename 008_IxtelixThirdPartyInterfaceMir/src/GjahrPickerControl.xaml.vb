''' <summary>
''' Code-behind for a XAML control whose constructor only loads its markup-defined component.
''' </summary>
Public Class GjahrPickerControl

    Sub New()
        InitializeComponent()
    End Sub

End Class
