' A stand-in for Ixtelix.Windows.Converters, which is not in the repository. It holds only the
' converters that 021 (WeeklyPeriodTimelineVisualizerControl.xaml) names.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Markup

''' <summary>
''' True when the bit numbered by the parameter (0 = lowest) is set in an enum or integer value.
''' </summary>
Public Class FlagBitSet0EnumConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse parameter Is Nothing Then Return False
        Return (System.Convert.ToInt64(value, CultureInfo.InvariantCulture) And (1L << System.Convert.ToInt32(parameter, CultureInfo.InvariantCulture))) <> 0
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

''' <summary>
''' Runs the value through its converters in order (back in reverse order).
''' </summary>
<ContentProperty("Converters")>
Public Class BindingChainConverter
    Implements IValueConverter

    Public ReadOnly Property Converters As New List(Of IValueConverter)

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        For Each conv As IValueConverter In Converters
            value = conv.Convert(value, targetType, parameter, culture)
        Next
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        For i As Integer = Converters.Count - 1 To 0 Step -1
            value = Converters(i).ConvertBack(value, targetType, parameter, culture)
        Next
        Return value
    End Function
End Class

''' <summary>
''' Takes a point in time as a DateTimeOffset (a DateTime in local time); other values pass.
''' </summary>
Public Class UserReadableNaturalTimeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is DateTime Then Return New DateTimeOffset(CDate(value))
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf value Is DateTimeOffset Then Return CType(value, DateTimeOffset).LocalDateTime
        Return value
    End Function
End Class
