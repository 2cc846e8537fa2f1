Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace ViewModels

    ''' <summary>
    ''' Markup extension for the daily header cells' ItemTemplateSelector: an event item gets an
    ''' EventItemControl in the visualizer's EventItemControlStyle, any other item the default template.
    ''' </summary>
    Public Class DayPeriodItemsDataTemplateselector
        Inherits MarkupExtension

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return New Selector
        End Function

        Private Class Selector
            Inherits DataTemplateSelector

            Private Shared _eventTemplate As DataTemplate

            Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
                If TypeOf item Is ISchedulableEvent Then Return EventTemplate
                Return MyBase.SelectTemplate(item, container)
            End Function

            Private Shared ReadOnly Property EventTemplate As DataTemplate
                Get
                    If _eventTemplate Is Nothing Then
                        Dim item As New FrameworkElementFactory(GetType(EventItemControl))
                        item.SetBinding(FrameworkElement.StyleProperty, New System.Windows.Data.Binding("EventItemControlStyle") With {
                            .RelativeSource = New System.Windows.Data.RelativeSource(System.Windows.Data.RelativeSourceMode.FindAncestor, GetType(DailyPeriodTimelineVisualizerControl), 1)})
                        _eventTemplate = New DataTemplate With {.VisualTree = item}
                        _eventTemplate.Seal()
                    End If
                    Return _eventTemplate
                End Get
            End Property
        End Class

    End Class

End Namespace
