Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace ViewModels

    ''' <summary>
    ''' Markup extension for the daily header cells' ItemTemplateSelector: an event item gets
    ''' the visualizer's EventItemTemplate (an EventItemControl in its EventItemControlStyle, with the
    ''' event handlers), any other item the default template.
    ''' </summary>
    Public Class DayPeriodItemsDataTemplateselector
        Inherits MarkupExtension

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return New Selector
        End Function

        Private Class Selector
            Inherits DataTemplateSelector

            Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
                If TypeOf item Is ISchedulableEvent Then Return CType(CType(container, FrameworkElement).FindResource("EventItemTemplate"), DataTemplate)
                Return MyBase.SelectTemplate(item, container)
            End Function
        End Class

    End Class

End Namespace
