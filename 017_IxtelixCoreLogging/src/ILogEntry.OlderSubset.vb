''' <summary>
''' Declares a log entry with a settable timestamp and read-only number, level and text.
''' </summary>
Public Interface ILogEntry

    Property Timestamp As DateTime
    ReadOnly Property Number As Integer
    ReadOnly Property LogLevel As LogLevel
    ReadOnly Property Text As String
End Interface
