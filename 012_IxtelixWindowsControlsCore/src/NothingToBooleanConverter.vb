' Gives True when the bound value is Nothing and False for any other value. ConvertBack throws, so
' this converter suits only bindings that never write back to the source.
Imports System.Windows.Data
Imports System.Globalization

<ValueConversion(GetType(Object), GetType(Boolean))>
Public Class NothingToBooleanConverter
  Implements IValueConverter

  Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    Return (value Is Nothing)
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Throw New NotImplementedException
  End Function

End Class
