Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' An event in the weekly visualizer's rows: shows its event's DisplayText (the DataContext) with
''' the times the style binds to StartTime and EndTime as tooltip.
''' </summary>
Public Class ImprovedDateFilterControl
    Inherits ContentControl

    ''' <summary>
    ''' HeaderDate, ParentEvents, Caption and Data are only stored for bindings and styles; none of
    ''' them has a callback.
    ''' </summary>
    Public Shared ReadOnly HeaderDateProperty As DependencyProperty = DependencyProperty.Register("HeaderDate", GetType(Object), GetType(ImprovedDateFilterControl))
    ''' <summary>
    ''' StartTime and EndTime share one callback, so the tooltip is rebuilt when either of them
    ''' changes.
    ''' </summary>
    Public Shared ReadOnly StartTimeProperty As DependencyProperty = DependencyProperty.Register("StartTime", GetType(Object), GetType(ImprovedDateFilterControl), New FrameworkPropertyMetadata(Nothing, AddressOf OnTimeChanged))
    Public Shared ReadOnly EndTimeProperty As DependencyProperty = DependencyProperty.Register("EndTime", GetType(Object), GetType(ImprovedDateFilterControl), New FrameworkPropertyMetadata(Nothing, AddressOf OnTimeChanged))
    Public Shared ReadOnly ParentEventsProperty As DependencyProperty = DependencyProperty.Register("ParentEvents", GetType(Object), GetType(ImprovedDateFilterControl))
    Public Shared ReadOnly CaptionProperty As DependencyProperty = DependencyProperty.Register("Caption", GetType(String), GetType(ImprovedDateFilterControl))
    Public Shared ReadOnly DataProperty As DependencyProperty = DependencyProperty.Register("Data", GetType(Object), GetType(ImprovedDateFilterControl))

    Public Sub New()
        ' The binding is set as a local value in the constructor, so it outranks any Content
        ' setter in a style, and it follows each change of the DataContext's DisplayText.
        SetBinding(ContentProperty, New Binding("DisplayText"))
    End Sub

    Public Property HeaderDate As Object
        Get
            Return GetValue(HeaderDateProperty)
        End Get
        Set(value As Object)
            SetValue(HeaderDateProperty, value)
        End Set
    End Property

    Public Property StartTime As Object
        Get
            Return GetValue(StartTimeProperty)
        End Get
        Set(value As Object)
            SetValue(StartTimeProperty, value)
        End Set
    End Property

    Public Property EndTime As Object
        Get
            Return GetValue(EndTimeProperty)
        End Get
        Set(value As Object)
            SetValue(EndTimeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The events of the row the control stands in.
    ''' </summary>
    Public Property ParentEvents As Object
        Get
            Return GetValue(ParentEventsProperty)
        End Get
        Set(value As Object)
            SetValue(ParentEventsProperty, value)
        End Set
    End Property

    Public Property Caption As String
        Get
            Return CStr(GetValue(CaptionProperty))
        End Get
        Set(value As String)
            SetValue(CaptionProperty, value)
        End Set
    End Property

    Public Property Data As Object
        Get
            Return GetValue(DataProperty)
        End Get
        Set(value As Object)
            SetValue(DataProperty, value)
        End Set
    End Property

    Private Shared Sub OnTimeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctrl = DirectCast(d, ImprovedDateFilterControl)
        ' Both values are plain objects formatted with their own ToString, and Nothing formats as
        ' empty; with StartTime set and EndTime still Nothing, the tooltip reads "<start> - ".
        ' Until either property changes, no tooltip is set.
        ctrl.ToolTip = String.Format("{0} - {1}", ctrl.StartTime, ctrl.EndTime)
    End Sub

End Class

''' <summary>
''' Hands the row's events (values(0)) to ImprovedDateFilterControl.ParentEvents.
''' </summary>
Public Class ParentEventsDateTimeMultiValueConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' The converter holds no state, so one shared instance serves every binding.
    ''' </summary>
    Public Shared ReadOnly Instance As New ParentEventsDateTimeMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' No values or an empty array gives Nothing; any values after the first are ignored.
        If values Is Nothing OrElse values.Length = 0 Then Return Nothing
        Return values(0)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        ' ConvertBack throws, so a binding using this converter must not write back to its
        ' sources.
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' A comment on a note; shown in the weekly visualizer's event tooltip.
''' </summary>
Public Class Comment
    Public Property CreatedOn As DateTime
    Public Property Text As String
End Class

''' <summary>
''' A note event with its comments; shown in the weekly visualizer's event tooltip.
''' </summary>
Public Class Note
    ''' <summary>
    ''' Each Note starts with the type text "Note" unless it is set otherwise.
    ''' </summary>
    Public Property EventType As String = "Note"
    Public Property CreatedOn As DateTime
    Public Property LastModifiedOn As DateTime
    Public Property Text As String
    ''' <summary>
    ''' The list is created with the object, so Comments is an empty list rather than Nothing until
    ''' it is replaced.
    ''' </summary>
    Public Property Comments As New List(Of Comment)
End Class

''' <summary>
''' Attached IsUiElementVisible: set on a panel, it shows (True) or collapses (False) the panel.
''' </summary>
Public NotInheritable Class AttachedProperties

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; it holds only shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The default is True and the callback runs only on a change, so an element left at the
    ''' default keeps whatever Visibility it already has.
    ''' </summary>
    Public Shared ReadOnly IsUiElementVisibleProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsUiElementVisible", GetType(Boolean), GetType(AttachedProperties),
                                            New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsUiElementVisibleChanged))

    Public Shared Function GetIsUiElementVisible(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(IsUiElementVisibleProperty))
    End Function

    Public Shared Sub SetIsUiElementVisible(element As DependencyObject, value As Boolean)
        element.SetValue(IsUiElementVisibleProperty, value)
    End Sub

    Private Shared Sub OnIsUiElementVisibleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim element = TryCast(d, UIElement)
        ' Non-UIElement targets are ignored; False gives Collapsed, which also frees the element's
        ' layout space, not Hidden.
        If element IsNot Nothing Then element.Visibility = If(CBool(e.NewValue), Visibility.Visible, Visibility.Collapsed)
    End Sub

End Class

Namespace Global.Ixtelix.Windows.Controls.RecurringEvents

    ''' <summary>
    ''' A DateTimeOffset (or DateTime) becomes today's date at its time of day; other values pass.
    ''' </summary>
    Public Class DateTimeOffsetToDateTimeSinceMidnightConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' The offset's own clock time is used without conversion, so 14:30 at any offset
            ' becomes today at 14:30 local date.
            If TypeOf value Is DateTimeOffset Then Return Date.Today.Add(CType(value, DateTimeOffset).TimeOfDay)
            ' The result takes its date and Kind from Date.Today; only the time of day of the
            ' bound value survives.
            If TypeOf value Is DateTime Then Return Date.Today.Add(CDate(value).TimeOfDay)
            Return value
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' DoNothing leaves the source untouched, so edits on the target side never flow back.
            Return Binding.DoNothing
        End Function
    End Class

    ''' <summary>
    ''' A DateTime becomes its short time text ("14:30"); other values pass.
    ''' </summary>
    Public Class DateTimeToTimeStringConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' "t" is the culture's short-time pattern, so the text follows the binding's culture,
            ' for example "2:30 PM" in en-US or "14:30" in de-DE.
            If TypeOf value Is DateTime Then Return CDate(value).ToString("t", culture)
            Return value
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' As above, a two-way binding through this converter never updates its source.
            Return Binding.DoNothing
        End Function
    End Class

End Namespace
