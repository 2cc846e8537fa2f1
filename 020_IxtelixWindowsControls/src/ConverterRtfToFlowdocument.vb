Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Markup

<ValueConversion(GetType(String), GetType(FlowDocument))>
Public Class ConverterRtfToFlowDocument
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        'convert rtf string to flowDocument            
        If value IsNot Nothing AndAlso TypeOf (value) Is String Then
            Return Tools.StringExtensions.ConvertRtfTextToFlowDoc(CStr(value))
        Else
            ' Nothing and non-string values bind as an empty document, so the target always
            ' receives a FlowDocument.
            Return New FlowDocument
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        'convert flowDocument to rtf string
        If value IsNot Nothing AndAlso TypeOf (value) Is FlowDocument Then
            Return Tools.StringExtensions.ConvertFlowDocToRtfText(CType(value, FlowDocument))
        Else
            ' Anything other than a FlowDocument is written back as an empty string, not
            ' Nothing.
            Return ""
        End If
    End Function
End Class

<ValueConversion(GetType(String), GetType(FlowDocument))>
Public Class ConverterXamlToFlowDocument
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        'convert xaml string to flowDocument
        ' Null, non-string and whitespace-only values all give an empty document, so
        ' XamlReader.Parse only sees text with content. A parse error or a root that is not a
        ' FlowDocument throws, and the exception reaches the binding.
        If TypeOf (value) Is String AndAlso Not String.IsNullOrWhiteSpace(CStr(value)) Then
            ' Create FlowDocument using Xaml as input
            Return CType(Markup.XamlReader.Parse(CStr(value)), FlowDocument)
        Else
            Return New FlowDocument
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        'convert flowDocument to xaml string
        If value IsNot Nothing AndAlso TypeOf (value) Is FlowDocument Then
            ' The XAML written here is the text that Convert above parses back.
            Return XamlWriter.Save(CType(value, FlowDocument))
        Else
            Return String.Empty
        End If
    End Function
End Class
