''' <summary>
''' Extends ISimpleLogger with calls that take an explicit log level. Log accepts any object as the
''' message, optionally with an exception. The LogFormat overloads follow the shape of
''' String.Format: fixed overloads for one, two or three arguments plus a ParamArray overload for
''' any count. Each shape exists with or without an IFormatProvider, for culture-specific
''' formatting, and with or without an exception. Where they appear, the exception follows the level
''' and the provider comes before the format string, so neither is mistaken for a trailing format
''' argument.
''' </summary>
Public Interface ILogger
    Inherits ISimpleLogger

    Overloads Sub Log(ByVal logLevel As LogLevel, ByVal message As Object)
    Overloads Sub Log(ByVal logLevel As LogLevel, ByVal message As Object, ByVal innerEx As Exception)

    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal format As String, ByVal arg0 As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal provider As IFormatProvider, ByVal format As String, ByVal arg0 As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal provider As IFormatProvider, ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal provider As IFormatProvider, ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object)

    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal innerEx As Exception, ByVal format As String, ByVal arg0 As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal innerEx As Exception, ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal innerEx As Exception, ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal innerEx As Exception, ByVal provider As IFormatProvider, ByVal format As String, ByVal arg0 As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal innerEx As Exception, ByVal provider As IFormatProvider, ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal innerEx As Exception, ByVal provider As IFormatProvider, ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object)

    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal format As String, ByVal ParamArray args() As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal provider As IFormatProvider, ByVal format As String, ByVal ParamArray args() As Object)

    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal innerEx As Exception, ByVal format As String, ByVal ParamArray args() As Object)
    Overloads Sub LogFormat(ByVal logLevel As LogLevel, ByVal innerEx As Exception, ByVal provider As IFormatProvider, ByVal format As String, ByVal ParamArray args() As Object)

End Interface
