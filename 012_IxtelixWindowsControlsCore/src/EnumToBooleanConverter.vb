' Gives True when an enum value equals the ConverterParameter and False otherwise. ConvertBack
' gives the parameter for True and UnsetValue for anything else.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(System.Enum), GetType(Boolean))>
Public Class EnumToBooleanConverter
  Implements IValueConverter

  Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

    If value Is Nothing Then
      Return False
    End If

    ' Values not defined in their enum, such as combined flags or out-of-range numbers, yield
    ' UnsetValue.
    If Not System.Enum.IsDefined(value.GetType(), value) Then
      Return DependencyProperty.UnsetValue
    End If

    If parameter Is Nothing Then
      Return False
    End If

    ' The parameter must be a value of the same enum type, since a string such as "Red" never
    ' equals the enum.
    Return Object.Equals(value, parameter)

  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

    If value Is Nothing Then
      If parameter Is Nothing Then
        Return DependencyProperty.UnsetValue
      Else
        Return DependencyProperty.UnsetValue
      End If
    End If

    ' False yields UnsetValue, so clearing the control writes nothing back to the source.
    If value.Equals(True) Then
      Return parameter
    Else
      Return DependencyProperty.UnsetValue
    End If

  End Function

End Class
