' A stand-in for Elretor.Windows, an outside assembly that 021's DailyPeriodTimelineVisualizerControl.xaml
' names. It holds only the three converters declared there.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' True shows, False (or Nothing) collapses; back from Visibility to Boolean.
''' </summary>
Public Class VisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible
    End Function
End Class

''' <summary>
''' Hands a parent's visibility (Boolean or Visibility) on as a Boolean, both ways.
''' </summary>
Public Class RecursiveLastItemVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Visibility Then Return CType(value, Visibility) = Visibility.Visible
        Return TypeOf value Is Boolean AndAlso CBool(value)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Convert(value, targetType, parameter, culture)
    End Function
End Class

''' <summary>
''' Boolean or Visibility to Visibility, one way.
''' </summary>
Public Class RecursiveLastItemSimpleVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Visibility Then Return value
        Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
