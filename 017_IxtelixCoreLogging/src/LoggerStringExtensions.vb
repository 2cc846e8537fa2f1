Partial Public Module LoggerStringExtensions

    ''' <summary>
    ''' Each helper checks the logger first, formats the message with String.Format, then calls
    ''' the matching level method. Formatting always happens here, before the logger sees the
    ''' text.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub DebugFormat(logger As SimpleLoggerBase, format As String, arg0 As Object)

        ' Checked before formatting, so a null logger is reported as such and not hidden by a
        ' format error.
        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' A null format throws ArgumentNullException and a placeholder beyond the given
        ' arguments throws FormatException, both in the caller.
        logger.Debug(String.Format(format, arg0))
    End Sub

    ''' <summary>
    ''' Placeholders {0} and {1} take arg0 and arg1 in that order.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub DebugFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object)

        ' Visual Basic lets an extension method be called on a variable holding Nothing, so such a
        ' call reaches this guard and the caller gets ArgumentNullException with ParamName
        ' "logger" instead of a NullReferenceException.
        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Example: "{0} of {1}" with arg0 = 3 and arg1 = 10 gives "3 of 10". A surplus argument is
        ' ignored without error, so "{0}" with the same two values gives "3".
        logger.Debug(String.Format(format, arg0, arg1))
    End Sub

    ''' <summary>
    ''' Up to three arguments have fixed overloads; more go through the ParamArray overload
    ''' below.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub DebugFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        ' Each overload repeats this guard itself instead of calling a shared helper, so a change
        ' to the null rule has to be made in every overload of the module.
        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Literal braces are doubled: "{{{0}}}" with 7 gives "{7}". A lone "{" or "}" in format
        ' throws FormatException here, before Debug is called.
        logger.Debug(String.Format(format, arg0, arg1, arg2))
    End Sub

    ''' <summary>
    ''' Without a provider the current culture is used. With CultureInfo.InvariantCulture,
    ''' "{0:N1}" of 1234.5 gives "1,234.5" on every machine, where a German culture would give
    ''' "1.234,5".
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub DebugFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' String.Format accepts a provider of Nothing and then uses the current culture, so
        ' passing Nothing makes these overloads behave like the ones without a provider.
        logger.Debug(String.Format(provider, format, arg0))
    End Sub

    ''' <summary>
    ''' The provider applies to every placeholder, so "{0:N1} / {1:N1}" of 1.5 and 2.5 uses the same
    ''' separators for both values.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub DebugFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' When provider returns an ICustomFormatter from GetFormat, String.Format passes each
        ' argument through it first, so the logged text can differ from the argument's own
        ' ToString result.
        logger.Debug(String.Format(provider, format, arg0, arg1))
    End Sub

    ''' <summary>
    ''' This is the last fixed-arity provider overload; a fourth value moves the call to the
    ''' provider ParamArray overload below.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub DebugFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Text after the colon goes to arguments that implement IFormattable, so "{0:X}" of 255
        ' gives "FF". For a type without IFormattable, the format part is ignored and ToString is
        ' used.
        logger.Debug(String.Format(provider, format, arg0, arg1, arg2))
    End Sub

    ''' <summary>
    ''' For four or more arguments; an existing array can be passed as args and becomes the
    ''' argument list.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub DebugFormat(logger As SimpleLoggerBase, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' If args is itself a null array reference, rather than an array holding nulls,
        ' String.Format throws ArgumentNullException from here, after the logger check has passed.
        logger.Debug(String.Format(format, args))
    End Sub

    ''' <summary>
    ''' The provider stands before format, so a call whose first argument after the logger is a
    ''' String binds to the overloads without a provider.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub DebugFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Alignment works the same in every overload: "{0,5}|" of 42 gives "   42|" and "{0,-5}|"
        ' gives "42   |", padding the formatted value to five characters.
        logger.Debug(String.Format(provider, format, args))
    End Sub

#Region " Error "

    ''' <summary>
    ''' Error and Fatal are the only levels with overloads that take an exception.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' An exception passed here as arg0 is only turned into text by String.Format. The
        ' exception object reaches Error as its own argument only through the innerEx overloads
        ' below.
        logger.Error(String.Format(format, arg0))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' No Try block surrounds the call, so an exception thrown by Error itself propagates to
        ' the caller just as a format error does.
        logger.Error(String.Format(format, arg0, arg1))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' With three values, "{2}{1}{0}" of "a", "b", "c" gives "cba". Placeholder order in the
        ' text need not follow argument order, and "{0}{0}" repeats arg0.
        logger.Error(String.Format(format, arg0, arg1, arg2))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' With CultureInfo.InvariantCulture as provider, 0.5 under "{0}" logs "0.5" whatever
        ' culture the process runs under.
        logger.Error(String.Format(provider, format, arg0))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Error(String.Format(provider, format, arg0, arg1))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Error(String.Format(provider, format, arg0, arg1, arg2))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Four or more values land here: "{0}-{1}-{2}-{3}" with 1, 2, 3 and 4 gives "1-2-3-4",
        ' since no fixed overload takes four.
        logger.Error(String.Format(format, args))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Indexes start at zero, so "{4}" with only four values in args throws FormatException
        ' even though four values were given.
        logger.Error(String.Format(provider, format, args))
    End Sub

    ''' <summary>
    ''' The exception goes before the format, matching ILogger.LogFormat; it is passed to Error
    ''' as a separate argument, not merged into the text.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, innerEx As Exception, format As String, arg0 As Object)

        ' innerEx is not checked for Nothing here. It is handed to Error unchanged, so what
        ' happens with a null exception is decided by Error.
        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' The message is built before Error is called, so a format error stops the exception
        ' from being logged.
        logger.Error(String.Format(format, arg0), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, innerEx As Exception, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Example: logger.ErrorFormat(ex, "Read {0} of {1}", 3, 10) logs "Read 3 of 10" and hands
        ' ex to Error as the second argument.
        logger.Error(String.Format(format, arg0, arg1), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, innerEx As Exception, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Error(String.Format(format, arg0, arg1, arg2), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, innerEx As Exception, provider As IFormatProvider, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' When both are given, the exception comes first, then the provider, then format, so both
        ' precede the message text in a call.
        logger.Error(String.Format(provider, format, arg0), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, innerEx As Exception, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Error(String.Format(provider, format, arg0, arg1), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, innerEx As Exception, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Error(String.Format(provider, format, arg0, arg1, arg2), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, innerEx As Exception, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' An exception placed inside args is formatted as text only; innerEx alone reaches Error
        ' as an exception object.
        logger.Error(String.Format(format, args), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ErrorFormat(logger As SimpleLoggerBase, innerEx As Exception, provider As IFormatProvider, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' This is the widest Error shape: exception, provider, format and any number of values,
        ' all formatted before Error is called.
        logger.Error(String.Format(provider, format, args), innerEx)
    End Sub

#End Region

#Region " Fatal "

    ''' <summary>
    ''' Same shapes as the Error overloads, calling Fatal instead.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Fatal is reached only when formatting succeeds, so a bad format string gives the caller
        ' a FormatException and Fatal is not called at all.
        logger.Fatal(String.Format(format, arg0))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Fatal(String.Format(format, arg0, arg1))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Fatal(String.Format(format, arg0, arg1, arg2))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Passing CultureInfo.CurrentCulture as provider gives the same text as the matching
        ' overload without a provider.
        logger.Fatal(String.Format(provider, format, arg0))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Fatal(String.Format(provider, format, arg0, arg1))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Fatal(String.Format(provider, format, arg0, arg1, arg2))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' A single Object() array passed as args supplies the values, so an array holding 1 and 2
        ' under "{0}+{1}" gives "1+2".
        logger.Fatal(String.Format(format, args))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Fatal(String.Format(provider, format, args))
    End Sub

    ''' <summary>
    ''' If formatting throws, the exception meant for Fatal is not logged; the FormatException
    ''' reaches the caller instead.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, innerEx As Exception, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Fatal(String.Format(format, arg0), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, innerEx As Exception, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' The two-value ErrorFormat example applies unchanged; only the called level differs, with
        ' innerEx again passed as Fatal's second argument.
        logger.Fatal(String.Format(format, arg0, arg1), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, innerEx As Exception, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Fatal(String.Format(format, arg0, arg1, arg2), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, innerEx As Exception, provider As IFormatProvider, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Fatal(String.Format(provider, format, arg0), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, innerEx As Exception, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Fatal(String.Format(provider, format, arg0, arg1), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, innerEx As Exception, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Fatal(String.Format(provider, format, arg0, arg1, arg2), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, innerEx As Exception, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' The exception must be the first argument after the logger. Placed later, it falls into
        ' the ParamArray overload without innerEx and is formatted as a value.
        logger.Fatal(String.Format(format, args), innerEx)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub FatalFormat(logger As SimpleLoggerBase, innerEx As Exception, provider As IFormatProvider, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Fatal(String.Format(provider, format, args), innerEx)
    End Sub

#End Region

    ''' <summary>
    ''' Info, Trace and Warning take no exception; use ErrorFormat or FatalFormat when one must
    ''' be kept.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub InfoFormat(logger As SimpleLoggerBase, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Formatting runs on every call before Info sees the text, so the cost of building the
        ' string is paid whatever Info then does with it.
        logger.Info(String.Format(format, arg0))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub InfoFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Info(String.Format(format, arg0, arg1))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub InfoFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Info(String.Format(format, arg0, arg1, arg2))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub InfoFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' The provider is used only for this one message; it does not change the culture of the
        ' thread or of later calls.
        logger.Info(String.Format(provider, format, arg0))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub InfoFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Info(String.Format(provider, format, arg0, arg1))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub InfoFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Info(String.Format(provider, format, arg0, arg1, arg2))
    End Sub

    ''' <summary>
    ''' A null element in args is written as an empty string by String.Format.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub InfoFormat(logger As SimpleLoggerBase, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' With no values at all, this overload is chosen and the text is still parsed, so
        ' "{{Ready}}" logs "{Ready}" and a lone brace throws FormatException.
        logger.Info(String.Format(format, args))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub InfoFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Info(String.Format(provider, format, args))
    End Sub

    ''' <summary>
    ''' Trace helpers follow the Debug shapes.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub TraceFormat(logger As SimpleLoggerBase, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Trace(String.Format(format, arg0))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub TraceFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Trace(String.Format(format, arg0, arg1))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub TraceFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' The "D" format pads integers: "{0:D4}" of 7 gives "0007". The same format on a Double
        ' throws FormatException at this line.
        logger.Trace(String.Format(format, arg0, arg1, arg2))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub TraceFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Trace(String.Format(provider, format, arg0))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub TraceFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Trace(String.Format(provider, format, arg0, arg1))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub TraceFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Trace(String.Format(provider, format, arg0, arg1, arg2))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub TraceFormat(logger As SimpleLoggerBase, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Arguments are converted to text when String.Format runs here, so an object changed after
        ' the call does not alter the message already passed to Trace.
        logger.Trace(String.Format(format, args))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub TraceFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Trace(String.Format(provider, format, args))
    End Sub

    ''' <summary>
    ''' Warning helpers follow the Debug shapes and call Warning.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub WarningFormat(logger As SimpleLoggerBase, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' An Object variable holding Nothing, passed as arg0, is written as an empty string, so
        ' "id={0}" logs "id=" rather than failing.
        logger.Warning(String.Format(format, arg0))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub WarningFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Warning(String.Format(format, arg0, arg1))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub WarningFormat(logger As SimpleLoggerBase, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Warning(String.Format(format, arg0, arg1, arg2))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub WarningFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' A provider such as CultureInfo.InvariantCulture keeps numbers in Warning messages
        ' readable on any machine, since separators no longer follow the local culture.
        logger.Warning(String.Format(provider, format, arg0))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub WarningFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Warning(String.Format(provider, format, arg0, arg1))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub WarningFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, arg0 As Object, arg1 As Object, arg2 As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        logger.Warning(String.Format(provider, format, arg0, arg1, arg2))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub WarningFormat(logger As SimpleLoggerBase, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Values beyond three use this overload; as with the others, extra array elements that no
        ' placeholder names are ignored.
        logger.Warning(String.Format(format, args))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub WarningFormat(logger As SimpleLoggerBase, provider As IFormatProvider, format As String, ParamArray args() As Object)

        If logger Is Nothing Then Throw New ArgumentNullException("logger")

        ' Every level in this module shares the same pattern of guard, then String.Format, then
        ' the level call, so a new level would need the same set of overloads.
        logger.Warning(String.Format(provider, format, args))
    End Sub

End Module
