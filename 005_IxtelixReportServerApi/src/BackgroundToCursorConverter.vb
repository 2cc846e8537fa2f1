Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Input

''' <summary>
''' The cursor of an item in the report tree (006 ReportTreesControl binds it to the dragged
''' object's IsDragging): a hand while it is dragged, the arrow otherwise.
''' </summary>
<ValueConversion(GetType(Boolean), GetType(Cursor))>
Public Class BackgroundToCursorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean AndAlso CBool(value) Then Return Cursors.Hand
        Return Cursors.Arrow
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
