''' <summary>
''' Looks up one log entry of type T by its sequence number.
''' </summary>
Public Interface ISingleLogEntryProvider(Of T As ILogEntry)

    Function GetSingleLogEntryByNumber(number As Integer) As T

End Interface
