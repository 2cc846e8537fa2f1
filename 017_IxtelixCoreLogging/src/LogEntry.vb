''' <summary>
''' Holds one log record: date, level, message, optional exception and sequence number. It keeps two
''' derived strings, ExceptionText and FullText, which are recomputed whenever the exception or the
''' message changes. GetFormattedText turns the record into file-style lines, with a 34-character
''' date-and-level prefix on the first line and the same width of spaces before each continuation
''' line. SetLogLevel accepts only the six named levels, and the constructors that take a level
''' route it through that check.
''' </summary>
Public Class LogEntry
    Implements ILogEntry

    ''' <summary>
    ''' The format is 23 characters long; together with an 11-character level tag from GetPreText
    ''' this gives the 34 stored in _PreTextLength.
    ''' </summary>
    Private ReadOnly datetimeFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private _LogLevel As LogLevel
    Private _Text As String = ""
    Private _ExceptionText As String
    Private _FullText As String = ""
    Private _Exception As System.Exception
    Private _Number As Integer
    Private _LogDate As DateTime
    ''' <summary>
    ''' This value isn't computed from the format. It must change together with datetimeFormat and
    ''' the tags in GetPreText if either changes width.
    ''' </summary>
    Private Shared _PreTextLength As Integer = 34

    ''' <summary>
    ''' Neither public constructor sets a level, so _LogLevel keeps the enum's default value until
    ''' SetLogLevel is called.
    ''' </summary>
    Public Sub New(text As String, exception As System.Exception)
        _LogDate = DateTime.Now
        _Text = text
        _Exception = exception
        UpdateExceptionText(_Exception)
    End Sub

    Public Sub New(text As String)
        _LogDate = DateTime.Now
        _Text = text
        _Exception = Nothing
        UpdateExceptionText(_Exception)
    End Sub

    Friend Sub New(level As LogLevel, message As String, ex As System.Exception)
        _LogDate = DateTime.Now
        SetLogLevel(level)
        _Text = message
        _Exception = ex
        UpdateExceptionText(_Exception)
    End Sub

    ''' <summary>
    ''' _Exception isn't assigned here and is still Nothing, so ExceptionText becomes empty and
    ''' FullText equals the message.
    ''' </summary>
    Friend Sub New(entryDate As DateTime, level As LogLevel, message As String)
        _LogDate = entryDate
        SetLogLevel(level)
        _Text = message
        UpdateExceptionText(_Exception)
    End Sub

    Public ReadOnly Property LogDate As DateTime Implements ILogEntry.LogDate
        Get
            Return _LogDate
        End Get
    End Property

    Public ReadOnly Property LogLevel As LogLevel Implements ILogEntry.LogLevel
        Get
            Return _LogLevel
        End Get
    End Property

    Public ReadOnly Property Text As String Implements ILogEntry.Text
        Get
            Return _Text
        End Get
    End Property

    Public ReadOnly Property ExceptionText As String Implements ILogEntry.ExceptionText
        Get
            Return _ExceptionText
        End Get
    End Property

    Public ReadOnly Property FullText As String Implements ILogEntry.FullText
        Get
            Return _FullText
        End Get
    End Property

    Public ReadOnly Property [Exception] As System.Exception Implements ILogEntry.Exception
        Get
            Return _Exception
        End Get
    End Property

    Public ReadOnly Property Number As Integer Implements ILogEntry.Number
        Get
            Return _Number
        End Get
    End Property

    Friend Shared ReadOnly Property PreTextLength As Integer
        Get
            Return _PreTextLength
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return GetFormattedText(False)
    End Function

    ''' <summary>
    ''' With prefix P and message "a", CrLf, "b", the result is P followed by "a", a line break, 34
    ''' spaces and "b". With withoutPreText True, neither the prefix nor the indent is written. No
    ''' line break follows the last line.
    ''' </summary>
    Public Function GetFormattedText(Optional withoutPreText As Boolean = False) As String Implements ILogEntry.GetFormattedText
        Dim sb As New System.Text.StringBuilder()
        Dim preText As String = GetPreText()
        If Not withoutPreText Then
            sb.Append(preText)
        End If

        Dim textWithException As String = GetTextWithException(Text, Exception)
        If Not String.IsNullOrWhiteSpace(textWithException) Then
            Dim lines As String()
            ' Text that contains CR has its LFs dropped and is split on CR; otherwise it is split
            ' on LF alone. RemoveEmptyEntries collapses consecutive breaks, so blank lines in the
            ' message disappear.
            If textWithException.IndexOf(ControlChars.Cr) > -1 Then
                textWithException = textWithException.Replace(vbLf, "")
                lines = textWithException.Split(New Char() {ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
            Else
                lines = textWithException.Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            End If

            For i As Integer = 0 To lines.Length - 1
                ' A line of only spaces isn't written, but the break after it still is, so it
                ' shows up as an empty line without indent.
                If Not String.IsNullOrWhiteSpace(lines(i).Trim()) Then
                    If Not withoutPreText AndAlso i > 0 Then
                        ' The indent matches the prefix width, so continuation lines line up under
                        ' the message text. An unrecognised level gives an empty prefix and
                        ' therefore no indent.
                        sb.Append(StrDup(preText.Length, " "c))
                    End If
                    sb.Append(lines(i))
                End If
                If i < lines.Length - 1 Then
                    sb.AppendLine()
                End If
            Next
        End If

        Return sb.ToString()
    End Function

    Public Function GetTextWithException() As String Implements ILogEntry.GetTextWithException
        Return GetTextWithException(Text, Exception)
    End Function

    Public Sub SetLogLevel(level As LogLevel) Implements ILogEntry.SetLogLevel
        ' Any value that isn't exactly one of the six named levels is rejected with
        ' ArgumentException, and the current level is kept.
        If Not CheckLogLevel(level) Then
            Throw New ArgumentException("LogLevel darf nicht kombiniert übgeben werden! Erlaubt sind: TRACE, INFO, WARNING, [ERROR], FATAL und DEBUG")
        End If
        _LogLevel = level
    End Sub

    Public Sub SetException(exception As System.Exception) Implements ILogEntry.SetException
        _Exception = exception
        UpdateExceptionText(_Exception)
    End Sub

    Public Sub SetNumber(number As Integer) Implements ILogEntry.SetNumber
        _Number = number
    End Sub

    Private Function GetPreText() As String
        Dim result As String
        ' Any value outside the six cases gets an empty prefix rather than an exception.
        Select Case Me.LogLevel
            Case Ixtelix.Core.Logging.LogLevel.TRACE
                result = LogDate.ToString(datetimeFormat) & " [TRACE]   "
            Case Ixtelix.Core.Logging.LogLevel.INFO
                result = LogDate.ToString(datetimeFormat) & " [INFO]    "
            Case Ixtelix.Core.Logging.LogLevel.DEBUG
                result = LogDate.ToString(datetimeFormat) & " [DEBUG]   "
            Case Ixtelix.Core.Logging.LogLevel.WARNING
                result = LogDate.ToString(datetimeFormat) & " [WARNING] "
            Case Ixtelix.Core.Logging.LogLevel.ERROR
                result = LogDate.ToString(datetimeFormat) & " [ERROR]   "
            Case Ixtelix.Core.Logging.LogLevel.FATAL
                result = LogDate.ToString(datetimeFormat) & " [FATAL]   "
            Case Else
                result = ""
        End Select
        Return result
    End Function

    ''' <summary>
    ''' There are four cases: a blank message with no exception gives an empty string, and only an
    ''' exception gives its log string. Both together give the message, an empty line and the
    ''' exception string. A non-blank message alone is returned unchanged.
    ''' </summary>
    Private Shared Function GetTextWithException(message As String, ex As System.Exception) As String
        Dim result As String
        If String.IsNullOrWhiteSpace(message) AndAlso ex Is Nothing Then
            result = ""
        ElseIf ex IsNot Nothing Then
            Dim exceptionString As String = LoggerStringExtensions.CreateLogString(ex, 0)
            If String.IsNullOrWhiteSpace(message) Then
                result = exceptionString
            Else
                Dim sb As New System.Text.StringBuilder()
                sb.AppendLine(message)
                sb.AppendLine()
                sb.Append(exceptionString)
                result = sb.ToString()
            End If
        Else
            result = message
        End If
        Return result
    End Function

    ''' <summary>
    ''' Must run after _Text is set, because FullText is built from the Text property. ExceptionText
    ''' passes an empty message, so it holds only the exception part.
    ''' </summary>
    Private Sub UpdateExceptionText(ex As System.Exception)
        _ExceptionText = GetTextWithException("", ex)
        _FullText = Me.GetTextWithException()
    End Sub

    Private Shared Function CheckLogLevel(level As LogLevel) As Boolean
        Dim result As Boolean
        Select Case level
            Case Ixtelix.Core.Logging.LogLevel.TRACE,
                 Ixtelix.Core.Logging.LogLevel.INFO,
                 Ixtelix.Core.Logging.LogLevel.WARNING,
                 Ixtelix.Core.Logging.LogLevel.ERROR,
                 Ixtelix.Core.Logging.LogLevel.FATAL,
                 Ixtelix.Core.Logging.LogLevel.DEBUG
                result = True
            Case Else
                result = False
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Only FullText is refreshed, since ExceptionText doesn't depend on the message. The text is
    ''' appended as given, so the caller must supply any separator.
    ''' </summary>
    Friend Sub AddText(additionalText As String)
        _Text &= additionalText
        _FullText = Me.GetTextWithException()
    End Sub

End Class
