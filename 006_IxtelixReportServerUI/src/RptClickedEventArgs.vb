''' <summary>
''' Event data carrying a report code, fixed at construction and exposed read-only as ReportCode.
''' </summary>
Public Class RptClickedEventArgs
    Inherits EventArgs

    Private ReadOnly _reportCode As String

    Public Sub New(repCode As String)
        _reportCode = repCode
    End Sub

    Public ReadOnly Property ReportCode As String
        Get
            Return _reportCode
        End Get
    End Property
End Class
