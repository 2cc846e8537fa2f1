''' <summary>
''' Event data carrying one log entry. Every property reads through to that entry, so the values
''' reflect later changes to it.
''' </summary>
Public Class TextWritedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal logEntry As ILogEntry)
        ' Rejecting Nothing here keeps the read-through getters from failing on a missing entry.
        If (logEntry Is Nothing) Then
            Throw New ArgumentNullException("logEntry")
        End If
        _LogEntry = logEntry
    End Sub

    Private _LogEntry As ILogEntry
    Public ReadOnly Property LogLevel As LogLevel
        Get
            Return LogEntry.LogLevel
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            Return LogEntry.Text
        End Get
    End Property

    Public ReadOnly Property ExceptionText As String
        Get
            Return LogEntry.ExceptionText
        End Get
    End Property

    Public ReadOnly Property FullText As String
        Get
            Return LogEntry.FullText
        End Get
    End Property
    Public ReadOnly Property LogEntry As ILogEntry
        Get
            Return _LogEntry
        End Get
    End Property

End Class
