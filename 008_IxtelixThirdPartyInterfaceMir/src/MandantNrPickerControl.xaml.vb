Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ThirdParty.PreInterface
Partial Public Class MandantNrPickerControl

    ''' <summary>
    ''' InitializeComponent must run first so dgFibuMandantPicker exists when the wizard fills it.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

End Class
