''' <summary>
''' Gibt die Loglevels an.
''' </summary>
<Flags()> _
Public Enum LogLevel
  TRACE = &H1
  INFO = &H2
  WARNING = &H4
  [ERROR] = &H8
  FATAL = &H10
  DEBUG = &H20
  ALL = TRACE Or INFO Or WARNING Or [ERROR] Or FATAL Or DEBUG

  ''' <summary>
  ''' SUMMARY and DEFAULT share the value &amp;H1E and cannot be told apart.
  ''' </summary>
  [SUMMARY] = INFO Or WARNING Or [ERROR] Or FATAL
  [DEFAULT] = INFO Or WARNING Or [ERROR] Or FATAL
  ''' <summary>
  ''' &amp;H1F: every level except DEBUG.
  ''' </summary>
  DIAGNOSTIC = TRACE Or INFO Or WARNING Or [ERROR] Or FATAL
End Enum
