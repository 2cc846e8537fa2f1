' A stand-in for SAPBusinessObjects.WPF.Viewer (the SAP Crystal Reports viewer for WPF), which is not
' to be had here. It holds only the members that 006 ReportDisplayControl uses: the viewer keeps
' the report source it is given and renders nothing.

Imports System.Windows
Imports System.Windows.Controls

Namespace SAPBusinessObjects.WPF.Viewer

    Public Class CrystalReportsViewer
        Inherits UserControl

        Public Property Owner As Window
        Public Property ShowPrintButton As Boolean = True
        Public ReadOnly Property ViewerCore As New ViewerCore()

    End Class

    Public Class ViewerCore
        Public Property ReportSource As Object
    End Class

End Namespace
