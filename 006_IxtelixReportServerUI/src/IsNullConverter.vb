' WPF binding converter that returns True for Nothing and for any string that is empty or only
' whitespace, and False for every other value; ConvertBack throws, so it serves one-way bindings
' only.
Imports System.Windows.Data


Public Class IsNullConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is String Then Return String.IsNullOrWhiteSpace(CStr(value))
        Return value Is Nothing


    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function


End Class
