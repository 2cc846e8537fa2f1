' Turns an exception into multi-line text for log output: its message and type name, then for each
' stack frame the declaring type and method and, where available, file and line number. Inner
' exceptions are rendered recursively below an "Inner Exception:" heading, each level indented two
' more spaces. A second extension maps a Boolean to a yes or no text, which defaults to German
' words.
Imports System.Reflection
Imports System.Diagnostics
Imports System.Runtime.CompilerServices
Imports System.Text

Partial Public Module LoggerStringExtensions

    <Extension()>
    Public Function CreateLogString(ex As Exception, Optional indent As Integer = 0) As String
        ' A null exception returns Nothing rather than empty text; the recursive call happens only
        ' for a non-null inner exception.
        If ex Is Nothing Then Return Nothing

        Dim log As New StringBuilder()
        If indent > 0 Then
            log.Append(StrDup((indent * 2), " "c))
        End If
        log.Append("Message: ")
        log.AppendLine(ex.Message)
        If indent > 0 Then
            log.Append(StrDup((indent * 2), " "c))
        End If
        log.Append("Exception: ")
        log.Append(ex.GetType.Name)

        ' Passing True requests file and line information, which frames carry only when symbols
        ' are available.
        Dim trace As New StackTrace(ex, True)
        Dim frames() As StackFrame = trace.GetFrames()

        If frames IsNot Nothing AndAlso frames.Length > 0 Then
            log.AppendLine()
            Dim i As Integer
            For Each frame As StackFrame In frames
                ' Mono gives native and wrapper frames (e.g. of ODBC calls) without a method.
                If frame.GetMethod Is Nothing Then Continue For
                ' i counts only frames that have a method, so the trailing line break is left out
                ' only when no frame was skipped. For example, with 3 frames and one skipped, i
                ' ends at 2, 2 <> 3 holds, and a final newline is written.
                i += 1
                If indent > 0 Then
                    log.Append(StrDup((indent * 2), " "c))
                End If
                log.Append("Type: ")
                log.AppendLine(frame.GetMethod.DeclaringType.FullName)

                If indent > 0 Then
                    log.Append(StrDup((indent * 2), " "c))
                End If
                log.Append(frame.GetMethod.MemberType.ToString)
                log.Append(": ")
                log.Append(frame.GetMethod.ToString)

                If frame.HasSource Then
                    log.AppendLine()

                    If indent > 0 Then
                        log.Append(StrDup((indent * 2), " "c))
                    End If
                    log.Append("File: ")
                    log.AppendLine(frame.GetFileName)
                    If indent > 0 Then
                        log.Append(StrDup((indent * 2), " "c))
                    End If
                    log.Append("Linenumber: ")
                    log.Append(frame.GetFileLineNumber.ToString)
                    If i <> frames.Length Then log.AppendLine()
                ElseIf i <> frames.Length Then
                    log.AppendLine()
                End If
            Next
        End If


        If ex.InnerException IsNot Nothing Then
            log.AppendLine()
            log.AppendLine()

            If indent > 0 Then
                log.Append(StrDup((indent * 2), " "c))
            End If

            log.AppendLine("Inner Exception:")
            log.Append(CreateLogString(ex.InnerException, indent + 1))
        End If

        Return log.ToString
    End Function

    <Extension()>
    Public Function ToLogLocalizedOutput(value As Boolean, Optional yesText As String = "Ja", Optional noText As String = "Nein") As String
        If value Then
            Return yesText
        Else
            Return noText
        End If
    End Function

End Module
