' Lays out schedule items on a time grid. Each child's DataContext is read as an
' ISchedulableEvent, and its horizontal offset comes from a week or day converter. Children whose
' spans would overlap are pushed into successive horizontal tracks stacked downward. Eight
' dependency properties describe the visible range, the daily window, the column width and the
' time unit. Every one of them invalidates measure and arrange, and a real change to any of them
' also raises a matching bubbling routed event. MeasureOverride and ArrangeOverride run the same
' track-packing pass, so arrange relies on the DesiredSize values left by the preceding measure.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The panel only decides each child's vertical position. A child's horizontal placement is part of
''' its own desired width: the panel subtracts the computed left offset from DesiredSize.Width to
''' get the event's span width, and it arranges every child at x = 0.
''' </summary>
Friend Class EventPanel
    Inherits Panel

#Region "Properties"

    ''' <summary>
    ''' First moment of the visible range, passed to both converters as the range start. The
    ''' DateTime.Today default is read once, when this metadata is created, so it is the date at
    ''' type initialization rather than at instance creation.
    ''' </summary>
    Public Shared ReadOnly StartTimeVisualizedProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(StartTimeVisualized),
                                        GetType(Date),
                                        GetType(EventPanel),
                                        New FrameworkPropertyMetadata(DateTime.Today,
                                                                      FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange,
                                                                      AddressOf OnStartTimeVisualizedChanged))

    ''' <summary>
    ''' CLR wrapper only: XAML and bindings call SetValue and GetValue directly, so any logic added
    ''' to these accessors would be skipped on those paths.
    ''' </summary>
    Public Property StartTimeVisualized() As DateTime
        Get
            Return CDate(GetValue(StartTimeVisualizedProperty))
        End Get
        Set(ByVal value As DateTime)
            SetValue(StartTimeVisualizedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' End of the visible range, passed with StartTimeVisualized to both converters. Its default
    ''' uses the same one-time Today value, so a new panel starts with equal start and end.
    ''' </summary>
    Public Shared ReadOnly EndTimeVisualizedProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(EndTimeVisualized),
                                        GetType(Date),
                                        GetType(EventPanel),
                                        New FrameworkPropertyMetadata(Date.Today,
                                                                      FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange,
                                                                      AddressOf OnEndTimeVisualizedChanged))

    Public Property EndTimeVisualized() As DateTime
        Get
            Return CDate(GetValue(EndTimeVisualizedProperty))
        End Get
        Set(ByVal value As DateTime)
            SetValue(EndTimeVisualizedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Start of the visible part of each day. It is used only when UseDayTimeUnit is False, where
    ''' it goes to EventDayStartConverter. The default is midnight.
    ''' </summary>
    Public Shared ReadOnly DailyStartTimeShownProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(DailyStartTimeShown),
                                        GetType(TimeSpan),
                                        GetType(EventPanel),
                                        New FrameworkPropertyMetadata(TimeSpan.Zero,
                                                                      FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange,
                                                                      AddressOf OnDailyStartTimeShownChanged))

    Public Property DailyStartTimeShown() As TimeSpan
        Get
            Dim Result As Object = GetValue(DailyStartTimeShownProperty)
            ' The property is registered as TimeSpan, so GetValue yields a boxed TimeSpan. If this
            ' branch were ever taken, returning Nothing from a TimeSpan property in VB gives
            ' TimeSpan.Zero, i.e. 00:00.
            If Result Is Nothing Then
                Return Nothing
            End If
            Return CType(Result, TimeSpan)
        End Get
        Set(ByVal value As TimeSpan)
            SetValue(DailyStartTimeShownProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' End of the visible part of each day, used only in day mode. The default is 00:00 plus 23
    ''' hours, which is 23:00.
    ''' </summary>
    Public Shared ReadOnly DailyEndTimeShownProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(DailyEndTimeShown),
                                        GetType(TimeSpan),
                                        GetType(EventPanel),
                                        New FrameworkPropertyMetadata(TimeSpan.Zero.Add(New TimeSpan(23, 0, 0)),
                                                                      FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange,
                                                                      AddressOf OnDailyEndTimeShownChanged))

    Public Property DailyEndTimeShown() As TimeSpan
        Get
            Dim Result As Object = GetValue(DailyEndTimeShownProperty)
            If Result Is Nothing Then
                Return Nothing
            End If
            Return CType(Result, TimeSpan)
        End Get
        Set(ByVal value As TimeSpan)
            SetValue(DailyEndTimeShownProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Pixel width of one time column, handed to both converters to turn times into offsets. The
    ''' default is 115.
    ''' </summary>
    Public Shared ReadOnly ColumnWidthProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(ColumnWidth),
                                        GetType(Double),
                                        GetType(EventPanel),
                                        New FrameworkPropertyMetadata(115.0,
                                                                      FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange,
                                                                      AddressOf OnColumnWidthChanged))

    Public Property ColumnWidth() As Double
        Get
            Return CDbl(GetValue(ColumnWidthProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(ColumnWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Chooses the converter in CalculateLeftMargin. True selects EventWeekStartConverter together
    ''' with ShowOnlyWorkingDays; False selects EventDayStartConverter together with the daily
    ''' window.
    ''' </summary>
    Public Shared ReadOnly UseDayTimeUnitProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(UseDayTimeUnit),
                                        GetType(Boolean),
                                        GetType(EventPanel),
                                        New FrameworkPropertyMetadata(False,
                                                                      FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange,
                                                                      AddressOf OnUseDayTimeUnitChanged))

    Public Property UseDayTimeUnit() As Boolean
        Get
            Return CBool(GetValue(UseDayTimeUnitProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(UseDayTimeUnitProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Read only in week mode, since the day-mode converter call never receives it. Changing it
    ''' still reruns layout in either mode because of the metadata flags.
    ''' </summary>
    Public Shared ReadOnly ShowOnlyWorkingDaysProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(ShowOnlyWorkingDays),
                                        GetType(Boolean),
                                        GetType(EventPanel),
                                        New FrameworkPropertyMetadata(False,
                                                                      FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange,
                                                                      AddressOf OnShowOnlyWorkingDaysChanged))

    Public Property ShowOnlyWorkingDays() As Boolean
        Get
            Return CBool(GetValue(ShowOnlyWorkingDaysProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowOnlyWorkingDaysProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Length of time one column stands for, passed to both converters. The default is one hour.
    ''' </summary>
    Public Shared ReadOnly TimeUnitProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(TimeUnit),
                                        GetType(TimeSpan),
                                        GetType(EventPanel),
                                        New FrameworkPropertyMetadata(New TimeSpan(1, 0, 0),
                                                                      FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange,
                                                                      AddressOf OnTimeUnitChanged))

    Public Property TimeUnit() As TimeSpan
        Get
            Dim Result As Object = GetValue(TimeUnitProperty)
            If Result Is Nothing Then
                Return Nothing
            End If
            Return CType(Result, TimeSpan)
        End Get
        Set(ByVal value As TimeSpan)
            SetValue(TimeUnitProperty, value)
        End Set
    End Property

#End Region

#Region "Property Change Handlers"

    ''' <summary>
    ''' Handles a change to the ShowOnlyWorkingDays dependency property.
    ''' </summary>
    ''' <param name="source">EventPanel that changed its ShowOnlyWorkingDays.</param>
    ''' <param name="e">Event arguments.</param>
    Private Shared Sub OnShowOnlyWorkingDaysChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Static callback named in the metadata; it forwards to the instance method that raises
        ' the routed event. The shared Object.Equals compares the boxed values by value, so the
        ' event fires only for an actual difference.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, EventPanel).OnShowOnlyWorkingDaysChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles a change to the TimeUnit dependency property.
    ''' </summary>
    ''' <param name="source">EventPanel that changed its TimeUnit.</param>
    ''' <param name="e">Event arguments.</param>
    Private Shared Sub OnTimeUnitChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Same guard-then-forward pattern: the cast to EventPanel holds because the property is
        ' registered only for this owner type.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, EventPanel).OnTimeUnitChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles a change to the StartTimeVisualized dependency property.
    ''' </summary>
    ''' <param name="source">EventPanel that changed its StartTimeVisualized.</param>
    ''' <param name="e">Event arguments.</param>
    Private Shared Sub OnStartTimeVisualizedChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Layout has already been invalidated by the AffectsMeasure and AffectsArrange flags by
        ' this point; the callback adds only the notification.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, EventPanel).OnStartTimeVisualizedChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles a change to the EndTimeVisualized dependency property.
    ''' </summary>
    ''' <param name="source">EventPanel that changed its EndTimeVisualized.</param>
    ''' <param name="e">Event arguments.</param>
    Private Shared Sub OnEndTimeVisualizedChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Forwards to the instance raiser only when old and new dates differ.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, EventPanel).OnEndTimeVisualizedChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles a change to the DailyStartTimeShown dependency property.
    ''' </summary>
    ''' <param name="source">EventPanel that changed its DailyStartTimeShown.</param>
    ''' <param name="e">Event arguments.</param>
    Private Shared Sub OnDailyStartTimeShownChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Forwards to the instance raiser only when old and new TimeSpan values differ.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, EventPanel).OnDailyStartTimeShownChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles a change to the DailyEndTimeShown dependency property.
    ''' </summary>
    ''' <param name="source">EventPanel that changed its DailyEndTimeShown.</param>
    ''' <param name="e">Event arguments.</param>
    Private Shared Sub OnDailyEndTimeShownChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Forwards to the instance raiser only when old and new TimeSpan values differ.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, EventPanel).OnDailyEndTimeShownChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles a change to the ColumnWidth dependency property.
    ''' </summary>
    ''' <param name="source">EventPanel that changed its ColumnWidth.</param>
    ''' <param name="e">Event arguments.</param>
    Private Shared Sub OnColumnWidthChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Forwards to the instance raiser only when old and new widths differ as doubles.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, EventPanel).OnColumnWidthChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles a change to the UseDayTimeUnit dependency property.
    ''' </summary>
    ''' <param name="source">EventPanel that changed its UseDayTimeUnit.</param>
    ''' <param name="e">Event arguments.</param>
    Private Shared Sub OnUseDayTimeUnitChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Forwards to the instance raiser only when the Boolean actually flips.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, EventPanel).OnUseDayTimeUnitChanged()
        End If
    End Sub

#Region "Custom Events"

    ''' <summary>
    ''' Registered once for the type with Bubble routing, so the notification travels from the panel
    ''' up through its ancestors. Handlers get a plain RoutedEventHandler and receive neither the
    ''' old nor the new value.
    ''' </summary>
    Public Shared ReadOnly ShowOnlyWorkingDaysChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("ShowOnlyWorkingDaysChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventPanel))

    ''' <summary>
    ''' Builds fresh args for each raise, so listeners must read the property themselves to learn
    ''' the new value.
    ''' </summary>
    Protected Sub OnShowOnlyWorkingDaysChanged()
        Dim eventArgs As RoutedEventArgs = New RoutedEventArgs(ShowOnlyWorkingDaysChangedEvent)
        [RaiseEvent](eventArgs)
    End Sub

    ''' <summary>Occurs when the ShowOnlyWorkingDays property value changes.</summary>
    Public Custom Event ShowOnlyWorkingDaysChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            ' Handlers go into the element's routed-event store rather than a delegate field, so
            ' they also run when this event bubbles up from a nested EventPanel.
            [AddHandler](ShowOnlyWorkingDaysChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](ShowOnlyWorkingDaysChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            ' The sender argument is ignored; routing sets the source from the element that raised
            ' the event.
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Bubbling notification raised after StartTimeVisualized changes, following the same
    ''' registration pattern.
    ''' </summary>
    Public Shared ReadOnly StartTimeVisualizedChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("StartTimeVisualizedChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventPanel))

    Protected Sub OnStartTimeVisualizedChanged()
        Dim eventArgs As RoutedEventArgs = New RoutedEventArgs(StartTimeVisualizedChangedEvent)
        [RaiseEvent](eventArgs)
    End Sub

    ''' <summary>Occurs when the StartTimeVisualized property value changes.</summary>
    Public Custom Event StartTimeVisualizedChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            [AddHandler](StartTimeVisualizedChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](StartTimeVisualizedChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Bubbling notification raised after TimeUnit changes.
    ''' </summary>
    Public Shared ReadOnly TimeUnitChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("TimeUnitChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventPanel))

    Protected Sub OnTimeUnitChanged()
        Dim eventArgs As RoutedEventArgs = New RoutedEventArgs(TimeUnitChangedEvent)
        [RaiseEvent](eventArgs)
    End Sub

    ''' <summary>Occurs when the TimeUnit property value changes.</summary>
    Public Custom Event TimeUnitChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            [AddHandler](TimeUnitChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](TimeUnitChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Bubbling notification raised after EndTimeVisualized changes.
    ''' </summary>
    Public Shared ReadOnly EndTimeVisualizedChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("EndTimeVisualizedChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventPanel))

    Protected Sub OnEndTimeVisualizedChanged()
        Dim eventArgs As RoutedEventArgs = New RoutedEventArgs(EndTimeVisualizedChangedEvent)
        [RaiseEvent](eventArgs)
    End Sub

    ''' <summary>Occurs when the EndTimeVisualized property value changes.</summary>
    Public Custom Event EndTimeVisualizedChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            [AddHandler](EndTimeVisualizedChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](EndTimeVisualizedChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Bubbling notification raised after DailyStartTimeShown changes.
    ''' </summary>
    Public Shared ReadOnly DailyStartTimeShownChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("DailyStartTimeShownChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventPanel))

    Protected Sub OnDailyStartTimeShownChanged()
        Dim eventArgs As RoutedEventArgs = New RoutedEventArgs(DailyStartTimeShownChangedEvent)
        [RaiseEvent](eventArgs)
    End Sub

    ''' <summary>Occurs when the DailyStartTimeShown property value changes.</summary>
    Public Custom Event DailyStartTimeShownChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            [AddHandler](DailyStartTimeShownChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](DailyStartTimeShownChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Bubbling notification raised after DailyEndTimeShown changes.
    ''' </summary>
    Public Shared ReadOnly DailyEndTimeShownChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("DailyEndTimeShownChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventPanel))

    Protected Sub OnDailyEndTimeShownChanged()
        Dim eventArgs As RoutedEventArgs = New RoutedEventArgs(DailyEndTimeShownChangedEvent)
        [RaiseEvent](eventArgs)
    End Sub

    ''' <summary>Occurs when the DailyEndTimeShown property value changes.</summary>
    Public Custom Event DailyEndTimeShownChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            [AddHandler](DailyEndTimeShownChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](DailyEndTimeShownChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event


    ''' <summary>
    ''' Bubbling notification raised after UseDayTimeUnit changes.
    ''' </summary>
    Public Shared ReadOnly UseDayTimeUnitChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("UseDayTimeUnitChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventPanel))

    Protected Sub OnUseDayTimeUnitChanged()
        Dim eventArgs As RoutedEventArgs = New RoutedEventArgs(UseDayTimeUnitChangedEvent)
        [RaiseEvent](eventArgs)
    End Sub

    ''' <summary>Occurs when the UseDayTimeUnit property value changes.</summary>
    Public Custom Event UseDayTimeUnitChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            [AddHandler](UseDayTimeUnitChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](UseDayTimeUnitChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Bubbling notification raised after ColumnWidth changes.
    ''' </summary>
    Public Shared ReadOnly ColumnWidthChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("ColumnWidthChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventPanel))

    Protected Sub OnColumnWidthChanged()
        Dim eventArgs As RoutedEventArgs = New RoutedEventArgs(ColumnWidthChangedEvent)
        [RaiseEvent](eventArgs)
    End Sub

    ''' <summary>Occurs when the ColumnWidth property value changes.</summary>
    Public Custom Event ColumnWidthChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            [AddHandler](ColumnWidthChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](ColumnWidthChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

#End Region

#End Region

    ''' <summary>
    ''' Measures every child with the full available size, then packs the children into tracks so
    ''' that overlapping events land in different tracks. The width returned is that of the widest
    ''' child, and the height is the sum of the track heights. With no children both loops are
    ''' skipped and (0, 0) is returned.
    ''' </summary>
    Protected Overrides Function MeasureOverride(ByVal availableSize As Size) As Size
        Dim MaxWidth As Double = 0
        Dim MaxHeight As Double = 0

        ' Per-child offset and span width are keyed by element, so the sort and the packing pass
        ' can look them up without calling the converters again.
        Dim MapChildrenLeftMargin As New Dictionary(Of UIElement, Double)
        Dim MapChildrenDesiredWidth As New Dictionary(Of UIElement, Double)
        Dim AllChildrens As New List(Of UIElement)

        For Each Item As UIElement In InternalChildren
            ' Measuring has to come first: DesiredSize is read on the following lines, and
            ' ArrangeOverride reads it again without measuring.
            Item.Measure(availableSize)
            ' Each child is expected to be a FrameworkElement. A DataContext that is not an
            ' ISchedulableEvent yields Nothing, and CalculateLeftMargin then returns 0, so that
            ' child is treated as starting at the left edge.
            Dim ItemEvent As ISchedulableEvent = TryCast(TryCast(Item, FrameworkElement).DataContext, ISchedulableEvent)
            Dim LeftMargin As Double = CalculateLeftMargin(ItemEvent)
            ' The child's desired width already includes its offset, so subtracting the offset
            ' leaves the width of the event's own span. For example, an offset of 230 and a
            ' desired width of 345 give a span of 115.
            Dim DesiredWidth As Double = Item.DesiredSize.Width - LeftMargin
            ' DesiredWidth + LeftMargin equals the child's full desired width, so MaxWidth ends up
            ' as the widest child.
            If DesiredWidth + LeftMargin > MaxWidth Then MaxWidth = DesiredWidth + LeftMargin
            AllChildrens.Add(Item)
            MapChildrenLeftMargin.Add(Item, LeftMargin)
            MapChildrenDesiredWidth.Add(Item, DesiredWidth)
        Next

        ' Sorting by start offset, with wider first among equal starts, lets the greedy pass fill
        ' each track from left to right. When two events start together, the longer one goes into
        ' the upper track.
        AllChildrens = AllChildrens.OrderBy(Function(x) MapChildrenLeftMargin(x)).
                                    ThenByDescending(Function(x) MapChildrenDesiredWidth(x)).ToList

        ' i counts the children placed so far, and the loop ends once every child has a top. Each
        ' pass of the outer loop builds one track.
        Dim i As Integer = 0
        Dim PreviousTop As Double = 0
        Dim MapChildrenTop As New Dictionary(Of UIElement, Double)
        Do While i < InternalChildren.Count
            ' PreviousLeft is the right edge of the last event placed in the current track;
            ' resetting it to 0 opens a new, empty track.
            Dim PreviousLeft As Double = 0
            Dim TracksChildrens As New List(Of UIElement)
            For Each Item In AllChildrens
                ' A child joins the current track when it starts at or after the previous child's
                ' end, so touching spans share a track. Example: A at 0 width 100, B at 50 width
                ' 30, C at 120 width 40. Pass one places A and C at top 0 and skips B because 50 <
                ' 100; pass two places B below them.
                If PreviousLeft <= MapChildrenLeftMargin(Item) Then
                    MapChildrenTop.Add(Item, PreviousTop)
                    TracksChildrens.Add(Item)
                    PreviousLeft = MapChildrenLeftMargin(Item) + MapChildrenDesiredWidth(Item)
                    i += 1
                End If
            Next

            ' Placed children are removed after the scan rather than during it, because removing
            ' from AllChildrens while its For Each is running would throw.
            For Each Item In TracksChildrens
                AllChildrens.Remove(Item)
                ' Every item in this track has top PreviousTop, so this moves PreviousTop to the
                ' bottom of the tallest one. With heights 20 and 30 starting at 0, the next track
                ' begins at 30.
                If MapChildrenTop(Item) + Item.DesiredSize.Height > PreviousTop Then
                    PreviousTop = MapChildrenTop(Item) + Item.DesiredSize.Height
                End If
            Next
        Loop

        ' After the last pass, PreviousTop is the bottom of the last track, which is the total
        ' stacked height.
        MaxHeight = PreviousTop

        Return New Size(MaxWidth, MaxHeight)
    End Function

    ''' <summary>
    ''' Returns an event's horizontal offset within the visible range by delegating to one of two
    ''' converters, or 0 when there is no event. The week path receives ShowOnlyWorkingDays but not
    ''' the daily window, and the day path the reverse, so each of those settings matters only in
    ''' its own mode.
    ''' </summary>
    Private Function CalculateLeftMargin(ByVal currentEvent As ISchedulableEvent) As Double
        If currentEvent Is Nothing Then
            Return 0.0
        Else
            If Me.UseDayTimeUnit Then
                Return EventWeekStartConverter.CalculateLeftMargin(Me.StartTimeVisualized, Me.EndTimeVisualized, currentEvent.FromDate, currentEvent.ToDate, Me.ColumnWidth, Me.TimeUnit, Me.ShowOnlyWorkingDays)
            Else
                Return EventDayStartConverter.CalculateLeftMargin(Me.StartTimeVisualized, Me.EndTimeVisualized, currentEvent.FromDate, currentEvent.ToDate, Me.ColumnWidth, Me.TimeUnit, Me.DailyStartTimeShown, Me.DailyEndTimeShown)
            End If
        End If
    End Function

    ''' <summary>
    ''' Repeats the measure pass's packing to recover each child's top, using the DesiredSize values
    ''' left by the last measure. It then places every child at x = 0 with its desired size. Both
    ''' passes must stay identical, or the tops used here would disagree with the height
    ''' MeasureOverride reported.
    ''' </summary>
    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size

        'If there are no children there is nothing to do
        If InternalChildren.Count = 0 Then
            Return finalSize
        Else
            Dim MapChildrenLeftMargin As New Dictionary(Of UIElement, Double)
            Dim MapChildrenDesiredWidth As New Dictionary(Of UIElement, Double)
            Dim AllChildrens As New List(Of UIElement)

            For Each Item As UIElement In InternalChildren
                Dim ItemEvent As ISchedulableEvent = TryCast(TryCast(Item, FrameworkElement).DataContext, ISchedulableEvent)
                Dim LeftMargin As Double = CalculateLeftMargin(ItemEvent)
                ' There is no Measure call here; this relies on the DesiredSize set by the
                ' preceding measure, which the layout system runs before arrange.
                Dim DesiredWidth As Double = Item.DesiredSize.Width - LeftMargin
                AllChildrens.Add(Item)
                MapChildrenLeftMargin.Add(Item, LeftMargin)
                MapChildrenDesiredWidth.Add(Item, DesiredWidth)
            Next

            ' Same ordering as in MeasureOverride; changing one copy without the other would move
            ' children between tracks.
            AllChildrens = AllChildrens.OrderBy(Function(x) MapChildrenLeftMargin(x)).
                                        ThenByDescending(Function(x) MapChildrenDesiredWidth(x)).ToList

            Dim i As Integer = 0
            Dim PreviousTop As Double = 0
            Dim MapChildrenTop As New Dictionary(Of UIElement, Double)
            ' Same greedy track loop as in measure. For the earlier example (heights 20 each), A
            ' and C get top 0 and B gets top 20.
            Do While i < InternalChildren.Count
                Dim PreviousLeft As Double = 0
                Dim TracksChildrens As New List(Of UIElement)
                For Each Item In AllChildrens
                    If PreviousLeft <= MapChildrenLeftMargin(Item) Then
                        ' Each child gets exactly one entry because it leaves AllChildrens once
                        ' its track is formed. A second Add for the same element would throw.
                        MapChildrenTop.Add(Item, PreviousTop)
                        TracksChildrens.Add(Item)
                        PreviousLeft = MapChildrenLeftMargin(Item) + MapChildrenDesiredWidth(Item)
                        i += 1
                    End If
                Next

                For Each Item In TracksChildrens
                    AllChildrens.Remove(Item)
                    If MapChildrenTop(Item) + Item.DesiredSize.Height > PreviousTop Then
                        PreviousTop = MapChildrenTop(Item) + Item.DesiredSize.Height
                    End If
                Next
            Loop

            ' Iterates in child order, not sorted order. This works because every child already
            ' has a top in MapChildrenTop.
            For Each Item As UIElement In InternalChildren
                'Arrange the child with its calculated top margin
                Dim r As New Rect(New Point(0, MapChildrenTop(Item)), Item.DesiredSize)
                ' The rectangle starts at x = 0 and uses the full desired width, which already
                ' contains the left offset, so the event's content appears at its computed
                ' horizontal position.
                Item.Arrange(r)
            Next

            ' The panel reports the full size it was offered rather than the packed height
            ' computed in measure.
            Return finalSize

        End If
    End Function

End Class
