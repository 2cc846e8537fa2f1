''' <summary>
''' Logging at a fixed level per method. Error and Fatal also take an exception; a message that is
''' itself an exception is logged as exception.
''' </summary>
Public Interface ISimpleLogger
    Inherits IDisposable

    Sub Debug(ByVal message As Object)
    Sub Info(ByVal message As Object)
    Sub Warning(ByVal message As Object)
    Sub Trace(ByVal message As Object)
    Sub [Error](ByVal message As Object)
    Sub [Error](ByVal message As Object, ByVal innerEx As Exception)
    Sub Fatal(ByVal message As Object)
    Sub Fatal(ByVal message As Object, ByVal innerEx As Exception)

End Interface
