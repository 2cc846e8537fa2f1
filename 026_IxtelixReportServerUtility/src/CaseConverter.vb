' Upper-cases bound values for display when the binding target expects a String; other target
' types get the value unchanged, and converting back is not supported.
Imports System.Windows.Data

Public Class CaseConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object,
                            culture As Globalization.CultureInfo) As Object _
        Implements IValueConverter.Convert

        If targetType Is GetType(String) Then
            If value Is Nothing Then Return value    'NULL checken sonst Fehler
            ' ToUpper uses the thread's current culture, not the culture argument.
            Return value.ToString.ToUpper
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
                                culture As Globalization.CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
