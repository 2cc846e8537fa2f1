' Scales a bound numeric value by a whole-number factor fixed when the converter is created, and
' passes Nothing through unchanged.
Imports System.Globalization
Imports System.Windows.Data

Friend Class MultiplyByFactorConverter : Implements IValueConverter

	Public ReadOnly Factor As Integer

	Public Sub New(factor As Integer)
		Me.Factor = factor
	End Sub

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		' CDbl turns the value into a Double first, so with a factor of 3 an input of 2.5 gives
		' 7.5.
		Return If(value Is Nothing, value, CDbl(value) * Me.Factor)
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

		Throw New NotImplementedException()

	End Function

End Class
