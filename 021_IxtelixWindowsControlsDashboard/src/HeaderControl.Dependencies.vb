Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Core

Partial Friend Class HeaderControl
    Inherits UserControl

    ''' <summary>
    ''' Identifies the <see cref="StartTimeVisualized"/> dependency property
    ''' </summary>
    Public Shared ReadOnly StartTimeVisualizedProperty As DependencyProperty = DependencyProperty.Register("StartTimeVisualized", GetType(DateTime), GetType(HeaderControl), New FrameworkPropertyMetadata(DateTime.Today, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnStartTimeVisualizedChanged)))

    ''' <summary>
    ''' Identifies the <see cref="EndTimeVisualized"/> dependency property
    ''' </summary>
    Public Shared ReadOnly EndTimeVisualizedProperty As DependencyProperty = DependencyProperty.Register("EndTimeVisualized", GetType(DateTime), GetType(HeaderControl), New FrameworkPropertyMetadata(DateTime.Today, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnEndTimeVisualizedChanged)))

    ''' <summary>
    ''' Identifies the <see cref="DailyStartTimeShown"/> dependency property
    ''' </summary>
    Public Shared ReadOnly DailyStartTimeShownProperty As DependencyProperty = DependencyProperty.Register("DailyStartTimeShown", GetType(TimeSpan), GetType(HeaderControl), New FrameworkPropertyMetadata(TimeSpan.Zero, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnDailyStartTimeShownChanged)))

    ''' <summary>
    ''' Identifies the <see cref="DailyEndTimeShown"/> dependency property
    ''' </summary>
    Public Shared ReadOnly DailyEndTimeShownProperty As DependencyProperty = DependencyProperty.Register("DailyEndTimeShown", GetType(TimeSpan), GetType(HeaderControl), New FrameworkPropertyMetadata(TimeSpan.Zero.Add(New TimeSpan(23, 0, 0)), FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnDailyEndTimeShownChanged)))

    ''' <summary>
    ''' Identifies the <see cref="UseDayTimeUnit"/> dependency property
    ''' </summary>
    Public Shared ReadOnly UseDayTimeUnitProperty As DependencyProperty = DependencyProperty.Register("UseDayTimeUnit", GetType(Boolean), GetType(HeaderControl), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnUseDayTimeUnitChanged)))

    ''' <summary>
    ''' Identifies the <see cref="ShowOnlyWorkingDays"/> dependency property
    ''' </summary>
    Public Shared ReadOnly ShowOnlyWorkingDaysProperty As DependencyProperty = DependencyProperty.Register("ShowOnlyWorkingDays", GetType(Boolean), GetType(HeaderControl), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnShowOnlyWorkingDaysChanged)))

    ''' <summary>
    ''' Identifies the <see cref="GroupDaysInWeeks"/> dependency property
    ''' </summary>
    Public Shared ReadOnly GroupDaysInWeeksProperty As DependencyProperty = DependencyProperty.Register("GroupDaysInWeeks", GetType(Boolean), GetType(HeaderControl), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnGroupDaysInWeeksChanged)))

    ''' <summary>
    ''' Identifies the <see cref="HourSubdivision"/> dependency property
    ''' </summary>
    Public Shared ReadOnly HourSubdivisionProperty As DependencyProperty = DependencyProperty.Register("HourSubdivision", GetType(HourSubdivision), GetType(HeaderControl), New FrameworkPropertyMetadata(HourSubdivision.None, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnHourSubdivisionChanged)))

    ''' <summary>
    ''' Identifies the <see cref="DaySubdivision"/> dependency property
    ''' </summary>
    Public Shared ReadOnly DaySubdivisionProperty As DependencyProperty = DependencyProperty.Register("DaySubdivision", GetType(DaySubdivision), GetType(HeaderControl), New FrameworkPropertyMetadata(DaySubdivision.None, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnDaySubdivisionChanged)))

    ''' <summary>
    ''' Identifies the <see cref="ColumnWidth"/> dependency property
    ''' </summary>
    Public Shared ReadOnly ColumnWidthProperty As DependencyProperty = DependencyProperty.Register("ColumnWidth", GetType(Double), GetType(HeaderControl), New FrameworkPropertyMetadata(115.0, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnColumnWidthChanged)))

    ''' <summary>
    ''' Identifies the <see cref="WeekStartsAt"/> dependency property
    ''' </summary>
    Public Shared ReadOnly WeekStartsAtProperty As DependencyProperty = DependencyProperty.Register("WeekStartsAt", GetType(DayOfWeek), GetType(HeaderControl), New FrameworkPropertyMetadata(DayOfWeek.Monday, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnWeekStartsAtChanged)))

    ''' <summary>
    ''' Identifies the <see cref="DaySubdivisionWidth"/> dependency propertyKey
    ''' </summary>
    Private Shared ReadOnly DaySubdivisionWidthPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("DaySubdivisionWidth", GetType(Double), GetType(HeaderControl), New FrameworkPropertyMetadata(115.0, New PropertyChangedCallback(AddressOf OnDaySubdivisionWidthChanged)))

    ''' <summary>
    ''' Identifies the <see cref="DaySubdivisionWidth"/> dependency property
    ''' </summary>
    Public Shared ReadOnly DaySubdivisionWidthProperty As DependencyProperty = DaySubdivisionWidthPropertyKey.DependencyProperty

    ''' <summary>
    ''' Identifies the <see cref="HourSubdivisionWidth"/> dependency propertyKey
    ''' </summary>
    Private Shared ReadOnly HourSubdivisionWidthPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("HourSubdivisionWidth", GetType(Double), GetType(HeaderControl), New FrameworkPropertyMetadata(115.0, New PropertyChangedCallback(AddressOf OnHourSubdivisionWidthChanged)))

    ''' <summary>
    ''' Identifies the <see cref="HourSubdivisionWidth"/> dependency property
    ''' </summary>
    Public Shared ReadOnly HourSubdivisionWidthProperty As DependencyProperty = HourSubdivisionWidthPropertyKey.DependencyProperty

    ''' <summary>
    ''' Identifies the <see cref="HourSubdivisionTimeUnit"/> dependency propertyKey
    ''' </summary>
    Private Shared ReadOnly HourSubdivisionTimeUnitPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("HourSubdivisionTimeUnit", GetType(TimeSpan), GetType(HeaderControl), New FrameworkPropertyMetadata(New TimeSpan(1, 0, 0), New PropertyChangedCallback(AddressOf OnHourSubdivisionTimeUnitChanged)))

    ''' <summary>
    ''' Identifies the <see cref="HourSubdivisionTimeUnit"/> dependency property
    ''' </summary>
    Public Shared ReadOnly HourSubdivisionTimeUnitProperty As DependencyProperty = HourSubdivisionTimeUnitPropertyKey.DependencyProperty

    ''' <summary>
    ''' Identifies the <see cref="DaySubdivisionTimeUnit"/> dependency propertyKey
    ''' </summary>
    Private Shared ReadOnly DaySubdivisionTimeUnitPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("DaySubdivisionTimeUnit", GetType(TimeSpan), GetType(HeaderControl), New FrameworkPropertyMetadata(New TimeSpan(1, 0, 0, 0), New PropertyChangedCallback(AddressOf OnDaySubdivisionTimeUnitChanged)))

    ''' <summary>
    ''' Identifies the <see cref="DaySubdivisionTimeUnit"/> dependency property
    ''' </summary>
    Public Shared ReadOnly DaySubdivisionTimeUnitProperty As DependencyProperty = DaySubdivisionTimeUnitPropertyKey.DependencyProperty

    ''' <summary>
    ''' Identifies the <see cref="Headers"/> dependency propertyKey
    ''' </summary>
    Private Shared ReadOnly HeadersPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("Headers", GetType(IEnumerable), GetType(HeaderControl), New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnHeadersChanged)))

    ''' <summary>
    ''' Identifies the <see cref="Headers"/> dependency property
    ''' </summary>
    Public Shared ReadOnly HeadersProperty As DependencyProperty = HeadersPropertyKey.DependencyProperty

    ''' <summary>
    ''' Identifies the <see cref="FontInfo"/> dependency property
    ''' </summary>
    Public Shared ReadOnly FontInfoProperty As DependencyProperty = DependencyProperty.Register("FontInfo", GetType(FontInfo), GetType(HeaderControl), New FrameworkPropertyMetadata(DefaultFontInfo, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnFontInfoChanged)))

    ''' <Summary>
    ''' Identifies the FontInfoChanged routed event
    ''' </Summary>
    Public Shared ReadOnly FontInfoChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("FontInfoChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the WeekStartsAtChanged routed event
    ''' </Summary>
    Public Shared ReadOnly WeekStartsAtChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("WeekStartsAtChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the HeadersChanged routed event
    ''' </Summary>
    Public Shared ReadOnly HeadersChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("HeadersChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the DaySubdivisionWidthChanged routed event
    ''' </Summary>
    Public Shared ReadOnly DaySubdivisionWidthChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("DaySubdivisionWidthChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the HourSubdivisionWidthChanged routed event
    ''' </Summary>
    Public Shared ReadOnly HourSubdivisionWidthChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("HourSubdivisionWidthChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the HourSubdivisionTimeUnitChanged routed event
    ''' </Summary>
    Public Shared ReadOnly HourSubdivisionTimeUnitChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("HourSubdivisionTimeUnitChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the DaySubdivisionTimeUnitChanged routed event
    ''' </Summary>
    Public Shared ReadOnly DaySubdivisionTimeUnitChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("DaySubdivisionTimeUnitChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the HourSubdivisionChanged routed event
    ''' </Summary>
    Public Shared ReadOnly HourSubdivisionChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("HourSubdivisionChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the DaySubdivisionChanged routed event
    ''' </Summary>
    Public Shared ReadOnly DaySubdivisionChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("DaySubdivisionChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the ColumnWidthChanged routed event
    ''' </Summary>
    Public Shared ReadOnly ColumnWidthChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ColumnWidthChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the GroupDaysInWeeksChanged routed event
    ''' </Summary>
    Public Shared ReadOnly GroupDaysInWeeksChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("GroupDaysInWeeksChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the ShowOnlyWorkingDaysChanged routed event
    ''' </Summary>
    Public Shared ReadOnly ShowOnlyWorkingDaysChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ShowOnlyWorkingDaysChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the UseDayTimeUnitChanged routed event
    ''' </Summary>
    Public Shared ReadOnly UseDayTimeUnitChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("UseDayTimeUnitChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the StartTimeVisualizedChanged routed event
    ''' </Summary>
    Public Shared ReadOnly StartTimeVisualizedChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("StartTimeVisualizedChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the EndTimeVisualizedChanged routed event
    ''' </Summary>
    Public Shared ReadOnly EndTimeVisualizedChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("EndTimeVisualizedChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the DailyStartTimeShownChanged routed event
    ''' </Summary>
    Public Shared ReadOnly DailyStartTimeShownChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("DailyStartTimeShownChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))

    ''' <Summary>
    ''' Identifies the DailyEndTimeShownChanged routed event
    ''' </Summary>
    Public Shared ReadOnly DailyEndTimeShownChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("DailyEndTimeShownChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(HeaderControl))


    ''' <summary>
    ''' DaySubdivisionWidthChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnDaySubdivisionWidthChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The handler runs only when Object.Equals tells the values apart; boxed numbers
        ' compare by value. This value is written only through DaySubdivisionWidthPropertyKey,
        ' from OnDaySubdivisionChanged and OnColumnWidthChanged. Its default of 115 matches
        ' the ColumnWidth default.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            ' Borders bound to DaySubdivisionWidth resize through their bindings, so the
            ' handler only raises the routed event. The property is registered for
            ' HeaderControl, so any other source would make DirectCast throw.
            DirectCast(source, HeaderControl).OnDaySubdivisionWidthChanged()
        End If
    End Sub

    ''' <summary>
    ''' HourSubdivisionWidthChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnHourSubdivisionWidthChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Written only through HourSubdivisionWidthPropertyKey, from OnHourSubdivisionChanged
        ' and OnColumnWidthChanged. The default is 115, the same as ColumnWidth.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            ' Hour and minute borders bound to HourSubdivisionWidth follow it on their own, so
            ' no rebuild is needed.
            DirectCast(source, HeaderControl).OnHourSubdivisionWidthChanged()
        End If
    End Sub

    ''' <summary>
    ''' WeekStartsAtChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnWeekStartsAtChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The default is Monday. Week columns exist only when UseDayTimeUnit and
        ' GroupDaysInWeeks are both True, so only then does a change rebuild the headers.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            ' Any rebuild finishes before WeekStartsAtChanged is raised, so its handlers
            ' already see the new Headers.
            DirectCast(source, HeaderControl).OnWeekStartsAtChanged()
        End If
    End Sub

    ''' <summary>
    ''' HourSubdivisionTimeUnitChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnHourSubdivisionTimeUnitChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Written only by OnHourSubdivisionChanged, as one hour, 30 minutes or 15 minutes; the
        ' default is one hour. FillHourSubdivisionsGrid steps by this unit, so the stored
        ' value has to stay above zero.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            ' Nothing is rebuilt here. OnHourSubdivisionChanged sets this unit first and
            ' rebuilds afterwards, so this event fires before the new minute columns exist.
            DirectCast(source, HeaderControl).OnHourSubdivisionTimeUnitChanged()
        End If
    End Sub

    ''' <summary>
    ''' DaySubdivisionTimeUnitChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnDaySubdivisionTimeUnitChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Written only by OnDaySubdivisionChanged, as one day, 12 hours or 6 hours; the
        ' default is one day. The day builders step by their own fixed 12 and 6 hour spans,
        ' not by this value.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            ' Only the routed event is raised; nothing is rebuilt.
            DirectCast(source, HeaderControl).OnDaySubdivisionTimeUnitChanged()
        End If
    End Sub

    ''' <summary>
    ''' UseDayTimeUnitChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnUseDayTimeUnitChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The default is False, so a new control shows the hour layout. Every change rebuilds,
        ' because the two layouts share HeaderGrid and Headers.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, HeaderControl).OnUseDayTimeUnitChanged()
        End If
    End Sub

    ''' <summary>
    ''' ShowOnlyWorkingDaysChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnShowOnlyWorkingDaysChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Only the day layout drops weekends. The hour layout shows every day in the range, so
        ' it is not rebuilt.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            ' The event is raised whether or not a rebuild took place.
            DirectCast(source, HeaderControl).OnShowOnlyWorkingDaysChanged()
        End If
    End Sub

    ''' <summary>
    ''' GroupDaysInWeeksChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnGroupDaysInWeeksChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Week groups exist only in the day layout, so only that layout is rebuilt.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, HeaderControl).OnGroupDaysInWeeksChanged()
        End If
    End Sub

    ''' <summary>
    ''' StartTimeVisualizedChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnStartTimeVisualizedChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The default is DateTime.Today, as for the end, so a new control covers one day. Both
        ' layouts read the start, so every change rebuilds.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            ' Setting start and end one after the other rebuilds twice. If the start date is
            ' past the end date in between, that pass yields no day columns.
            DirectCast(source, HeaderControl).OnStartTimeVisualizedChanged()
        End If
    End Sub

    ''' <summary>
    ''' EndTimeVisualizedChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnEndTimeVisualizedChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Only the date part counts. Every layout runs through the whole end day, so 10:00 and
        ' 18:00 on the same day give the same columns.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, HeaderControl).OnEndTimeVisualizedChanged()
        End If
    End Sub

    ''' <summary>
    ''' DailyStartTimeShownChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnDailyStartTimeShownChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The default is TimeSpan.Zero, so each day's first hour column is 00:00. Only the
        ' hour layout reads it, so the day layout is not rebuilt.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, HeaderControl).OnDailyStartTimeShownChanged()
        End If
    End Sub

    ''' <summary>
    ''' DailyEndTimeShownChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnDailyEndTimeShownChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The default is 23 hours, and the hour loop includes its end, so the defaults give 24
        ' columns a day, 00:00 to 23:00. An end before DailyStartTimeShown leaves each day
        ' with only its date header.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, HeaderControl).OnDailyEndTimeShownChanged()
        End If
    End Sub

    ''' <summary>
    ''' ColumnWidthChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnColumnWidthChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The default is 115. Both subdivision widths are recomputed from it and reach the
        ' borders through bindings; the header structure and Headers stay as they are.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, HeaderControl).OnColumnWidthChanged()
        End If
    End Sub

    ''' <summary>
    ''' HourSubdivisionChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnHourSubdivisionChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The default is None. The handler sets HourSubdivisionWidth and
        ' HourSubdivisionTimeUnit before it rebuilds, because the minute columns step by that
        ' unit.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, HeaderControl).OnHourSubdivisionChanged()
        End If
    End Sub

    ''' <summary>
    ''' DaySubdivisionChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnDaySubdivisionChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The default is None. The handler sets DaySubdivisionWidth and
        ' DaySubdivisionTimeUnit, and it rebuilds only in the day layout.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, HeaderControl).OnDaySubdivisionChanged()
        End If
    End Sub

    ''' <summary>
    ''' HeadersChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnHeadersChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Each rebuild sets Headers to Nothing and then to a new List. A new list never equals
        ' the old one, since List(Of T) compares by reference. So a rebuild raises
        ' HeadersChanged twice, unless Headers was already Nothing.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            ' The first event comes before HeaderGrid is cleared, while Headers is Nothing;
            ' only the second one carries the finished list.
            DirectCast(source, HeaderControl).OnHeadersChanged()
        End If
    End Sub

    ''' <summary>
    ''' FontInfoChanged PropertyChanged Event CallBack
    ''' </summary>
    Private Shared Sub OnFontInfoChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The default is the shared DefaultFontInfo instance. Only FontInfoChanged is raised;
        ' existing header text blocks are not touched.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, HeaderControl).OnFontInfoChanged()
        End If
    End Sub

End Class
