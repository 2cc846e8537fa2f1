''' <summary>
''' Describes a log entry whose date, level, text, exception and number are read through properties,
''' while level, exception and number are assigned through the Set methods.
''' </summary>
Public Interface ILogEntry
  ReadOnly Property LogDate() As Date
  ReadOnly Property LogLevel() As LogLevel
  ReadOnly Property Text() As String
  ReadOnly Property ExceptionText() As String
  ReadOnly Property FullText() As String
  ReadOnly Property Exception() As Exception
  ReadOnly Property Number() As Integer

  Function GetFormattedText(Optional ByVal withoutPreText As Boolean = False) As String
  Function GetTextWithException() As String

  Sub SetLogLevel(level As LogLevel)
  Sub SetException(exception As Exception)
  Sub SetNumber(number As Integer)
End Interface
