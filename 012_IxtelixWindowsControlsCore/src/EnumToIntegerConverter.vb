' Converts between an enum value and its number, and both directions need the enum Type as
' ConverterParameter.
Imports System.Windows.Data
Imports System.Globalization

<ValueConversion(GetType(System.Enum), GetType(Integer))>
Public Class EnumToIntegerConverter
  Implements IValueConverter

  Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    Dim returnValue As Integer = 0
    If TypeOf parameter Is Type Then
      ' value.ToString() is parsed as a name or number of that enum, so "Green" becomes its
      ' underlying value through CInt. Without a Type parameter the result is 0.
      returnValue = CInt(System.Enum.Parse(parameter, value.ToString()))
    End If
    Return returnValue
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Dim returnValue As System.Enum = Nothing
    If TypeOf parameter Is Type Then
      ' Without a Type parameter the result is Nothing.
      returnValue = System.Enum.Parse(parameter, value.ToString())
    End If
    Return returnValue
  End Function


End Class
