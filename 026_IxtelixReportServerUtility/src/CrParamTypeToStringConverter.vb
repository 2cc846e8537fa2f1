' Turns Crystal Reports parameter value kinds into readable type names for WPF bindings, and turns
' those names back into numbers. Convert maps a ParameterValueKind or plain Integer to one of
' seven names, falling back to "Unknown" or the value's own text. ConvertBack maps the same names
' to their enum numbers and yields 0 for anything it cannot match. Each direction converts only
' when the target type matches and otherwise returns the value untouched.
Imports System.Windows.Data
Imports CrystalDecisions.Shared

Public Class CrParamTypeToStringConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object,
                            culture As Globalization.CultureInfo) As Object _
        Implements IValueConverter.Convert

        If targetType Is GetType(String) Then
            Dim result As String

            ' Both the boxed enum and a plain Integer are accepted, so the same Select works
            ' whichever form the source holds.
            If value IsNot Nothing AndAlso (TypeOf value Is ParameterValueKind OrElse TypeOf value Is Integer) Then
                Select Case CType(value, Integer)
                    Case ParameterValueKind.NumberParameter
                        result = "Number"
                    Case ParameterValueKind.CurrencyParameter
                        result = "Currency"
                    Case ParameterValueKind.BooleanParameter
                        result = "Boolean"
                    Case ParameterValueKind.DateParameter
                        result = "Date"
                    Case ParameterValueKind.DateTimeParameter
                        result = "DateTime"
                    Case ParameterValueKind.TimeParameter
                        result = "Time"
                    Case ParameterValueKind.StringParameter
                        result = "String"
                    ' Any other integer with no named kind above shows as "Unknown".
                    Case Else
                        result = "Unknown"
                End Select

            Else
                ' Other types show their ToString text, and Nothing becomes an empty string rather
                ' than Nothing.
                result = If(value Is Nothing, "", value.ToString)
            End If
            Return result
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
                                culture As Globalization.CultureInfo) As Object _
        Implements IValueConverter.ConvertBack

        If targetType Is GetType(Integer) Then
            Dim result As Integer

            If value IsNot Nothing AndAlso TypeOf value Is String Then
                Select Case CType(value, String)
                    Case "Number"
                        result = ParameterValueKind.NumberParameter
                    Case "Currency"
                        result = ParameterValueKind.CurrencyParameter
                    Case "Boolean"
                        result = ParameterValueKind.BooleanParameter
                    Case "Date"
                        result = ParameterValueKind.DateParameter
                    Case "DateTime"
                        result = ParameterValueKind.DateTimeParameter
                    Case "Time"
                        result = ParameterValueKind.TimeParameter
                    Case "String"
                        result = ParameterValueKind.StringParameter
                    Case Else
                        ' Unmatched names, including "Unknown" and numeric text such as "3", map
                        ' back to 0.
                        result = 0
                End Select
            Else
                result = 0
                ' Only non-string values reach here: a boxed Double 2.6 becomes 3 through CInt,
                ' values outside Integer range make CInt throw, and Nothing stays 0.
                If value IsNot Nothing AndAlso IsNumeric(value) Then
                    result = CInt(value)
                End If
            End If
            Return result
        Else
            Return value
        End If
    End Function

End Class
