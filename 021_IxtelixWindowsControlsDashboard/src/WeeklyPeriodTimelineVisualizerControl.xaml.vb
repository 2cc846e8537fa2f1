' Code-behind for a WPF week timeline control. It exposes its layout, range and selection as
' dependency properties. When most of these properties change, a shared static callback casts the
' sender and calls an instance On...Changed method, which raises a bubbling routed event. Setting
' WeekStartsAt also recomputes the read-only WeekEndsAt, which raises its own event. Mouse and
' drag handlers read the DataContext of the element under the pointer, either an ISchedulableEvent
' or a Header inside an ItemsControl whose DataContext is a Timeline. They write SelectedEvent,
' SelectedTime and SelectedGroup, which bind two-way by default, so the selection flows back to
' bound data.
Option Strict On
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Ixtelix.Core
Imports Ixtelix.Windows.Tools

''' <summary>
''' Interaction logic for WeeklyPeriodTimelineVisualizerControl.xaml
''' </summary>
Partial Class WeeklyPeriodTimelineVisualizerControl

#Region "Lifecycle"

    ''' <summary>
    ''' InitializeComponent loads the XAML half of this partial class, so any setup that uses
    ''' elements declared there has to be placed after the call.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

#Region "Dependency Properties"

#Region "Constant Default Values"

    ''' <summary>
    ''' Shared default for the FontInfo property, built once from the family and 10.0 size shown. VB
    ''' runs shared initializers in declaration order, so it must stay above FontInfoProperty;
    ''' placed below, the property would be registered with a Nothing default. It is a single shared
    ''' object, so every control that never sets FontInfo reads this same instance.
    ''' </summary>
    Public Shared ReadOnly Property DefaultFontInfo As New FontInfo(New FontFamily("Segoe UI"), 10.0R)

#End Region

    ''' <summary>
    ''' Currently selected event, with Nothing meaning no selection. BindsTwoWayByDefault makes a
    ''' plain Binding write back to its source, so selections made by the mouse handlers reach the
    ''' bound data without Mode=TwoWay.
    ''' </summary>
    Public Shared ReadOnly SelectedEventProperty As DependencyProperty =
        DependencyProperty.Register("SelectedEvent",
                                    GetType(ISchedulableEvent), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(Nothing,
                                      FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                      AddressOf OnSelectedEventChanged))
    ''' <summary>
    ''' CLR wrapper only. XAML and bindings call GetValue and SetValue directly, so logic added to
    ''' these accessors would be skipped; reactions belong in the change callback instead.
    ''' </summary>
    Public Property SelectedEvent As ISchedulableEvent
        Get
            Return DirectCast(GetValue(SelectedEventProperty), ISchedulableEvent)
        End Get
        Set(value As ISchedulableEvent)
            SetValue(SelectedEventProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Selected time slot, filled from a cell's Header.HeaderTime by the cell handlers.
    ''' DateTime.MinValue is the unset default; as a value type, SelectedTime is never Nothing.
    ''' </summary>
    Public Shared ReadOnly SelectedTimeProperty As DependencyProperty =
        DependencyProperty.Register("SelectedTime",
                                    GetType(DateTime), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(DateTime.MinValue,
                                      FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                      AddressOf OnSelectedTimeChanged))
    Public Property SelectedTime As DateTime
        Get
            ' CDate unboxes the stored DateTime, which always holds a date because the property is
            ' registered with GetType(DateTime).
            Return CDate(GetValue(SelectedTimeProperty))
        End Get
        Set(value As DateTime)
            SetValue(SelectedTimeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Group of the row whose cell was last clicked or dragged over, taken from Timeline.Group.
    ''' Like the other selection properties, it binds two-way by default.
    ''' </summary>
    Public Shared ReadOnly SelectedGroupProperty As DependencyProperty =
        DependencyProperty.Register("SelectedGroup",
                                    GetType(ISchedulableGroup), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(Nothing,
                                      FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                      AddressOf OnSelectedGroupChanged))
    Public Property SelectedGroup As ISchedulableGroup
        Get
            ' Returns Nothing until a cell handler or a binding sets a group.
            Return DirectCast(GetValue(SelectedGroupProperty), ISchedulableGroup)
        End Get
        Set(value As ISchedulableGroup)
            SetValue(SelectedGroupProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Source for the column headers. FrameworkPropertyMetadataOptions.None leaves bindings one-way
    ''' unless Mode is set. Only replacing the collection object can raise HeadersSourceChanged;
    ''' adding or removing items in the same collection does not change the property value.
    ''' </summary>
    Public Shared ReadOnly HeadersSourceProperty As DependencyProperty =
        DependencyProperty.Register("HeadersSource",
                                    GetType(IEnumerable), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(Nothing,
                                      FrameworkPropertyMetadataOptions.None,
                                      AddressOf OnHeadersSourceChanged))
    Public Property HeadersSource As IEnumerable
        Get
            Return DirectCast(GetValue(HeadersSourceProperty), IEnumerable)
        End Get
        Set(value As IEnumerable)
            SetValue(HeadersSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Source for the timeline rows, registered the same way as HeadersSource. A row's ItemsControl
    ''' must carry a Timeline as DataContext, or the cell handlers will return without selecting
    ''' anything.
    ''' </summary>
    Public Shared ReadOnly TimelinesSourceProperty As DependencyProperty =
        DependencyProperty.Register("TimelinesSource",
                                    GetType(IEnumerable), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(Nothing,
                                      FrameworkPropertyMetadataOptions.None,
                                      AddressOf OnTimelinesSourceChanged))
    Public Property TimelinesSource As IEnumerable
        Get
            Return DirectCast(GetValue(TimelinesSourceProperty), IEnumerable)
        End Get
        Set(value As IEnumerable)
            SetValue(TimelinesSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' DateTime.Today in metadata is evaluated once, when the shared fields initialize. Every
    ''' instance therefore defaults to the date of that moment, not the date on which the control is
    ''' created.
    ''' </summary>
    Public Shared ReadOnly StartTimeVisualizedProperty As DependencyProperty =
        DependencyProperty.Register("StartTimeVisualized",
                                    GetType(DateTime), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(DateTime.Today,
                                      FrameworkPropertyMetadataOptions.None,
                                      AddressOf OnStartTimeVisualizedChanged))
    Public Property StartTimeVisualized As DateTime
        Get
            Return CDate(GetValue(StartTimeVisualizedProperty))
        End Get
        Set(value As DateTime)
            SetValue(StartTimeVisualizedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default matches StartTimeVisualized, so an unset range starts and ends on the same date.
    ''' </summary>
    Public Shared ReadOnly EndTimeVisualizedProperty As DependencyProperty =
        DependencyProperty.Register("EndTimeVisualized",
                                    GetType(DateTime), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(DateTime.Today,
                                      FrameworkPropertyMetadataOptions.None,
                                      AddressOf OnEndTimeVisualizedChanged))
    Public Property EndTimeVisualized As DateTime
        Get
            Return CDate(GetValue(EndTimeVisualizedProperty))
        End Get
        Set(value As DateTime)
            SetValue(EndTimeVisualizedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Brush for the current day's column, defaulting to a transparent brush. That default brush is
    ''' one object shared by every control that leaves the property unset.
    ''' </summary>
    Public Shared ReadOnly CurrentDayColumnColorProperty As DependencyProperty =
        DependencyProperty.Register("CurrentDayColumnColor",
                                    GetType(SolidColorBrush), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(New SolidColorBrush(Colors.Transparent),
                                      FrameworkPropertyMetadataOptions.None,
                                      AddressOf OnCurrentDayColumnColorChanged))
    ''' <summary>
    ''' Typed as SolidColorBrush, not Brush, so gradient or image brushes cannot be assigned.
    ''' </summary>
    Public Property CurrentDayColumnColor As SolidColorBrush
        Get
            Return DirectCast(GetValue(CurrentDayColumnColorProperty), SolidColorBrush)
        End Get
        Set(value As SolidColorBrush)
            SetValue(CurrentDayColumnColorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Brush for weekend columns, with the same transparent, shared default as
    ''' CurrentDayColumnColor.
    ''' </summary>
    Public Shared ReadOnly WeekendDayColumnColorProperty As DependencyProperty =
        DependencyProperty.Register("WeekendDayColumnColor",
                                    GetType(SolidColorBrush), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(New SolidColorBrush(Colors.Transparent),
                                      FrameworkPropertyMetadataOptions.None,
                                      AddressOf OnWeekendDayColumnColorChanged))

    Public Property WeekendDayColumnColor As SolidColorBrush
        Get
            Return DirectCast(GetValue(WeekendDayColumnColorProperty), SolidColorBrush)
        End Get
        Set(value As SolidColorBrush)
            SetValue(WeekendDayColumnColorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Minimum row height, defaulting to 50.0 in WPF device-independent units.
    ''' </summary>
    Public Shared ReadOnly MinRowHeightProperty As DependencyProperty =
        DependencyProperty.Register("MinRowHeight",
                                    GetType(Double), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(50.0R,
                                      FrameworkPropertyMetadataOptions.None,
                                      AddressOf OnMinRowHeightChanged))

    Public Property MinRowHeight As Double
        Get
            ' CDbl unboxes the stored Double.
            Return CDbl(GetValue(MinRowHeightProperty))
        End Get
        Set(value As Double)
            SetValue(MinRowHeightProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Column width, defaulting to 115.0 device-independent units.
    ''' </summary>
    Public Shared ReadOnly ColumnWidthProperty As DependencyProperty =
        DependencyProperty.Register("ColumnWidth",
                                    GetType(Double), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(115.0R,
                                      FrameworkPropertyMetadataOptions.None,
                                      AddressOf OnColumnWidthChanged))

    Public Property ColumnWidth As Double
        Get
            Return CDbl(GetValue(ColumnWidthProperty))
        End Get
        Set(value As Double)
            SetValue(ColumnWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Working-days-only flag, defaulting to False. Changing it raises ShowOnlyWorkingDaysChanged.
    ''' </summary>
    Public Shared ReadOnly ShowOnlyWorkingDaysProperty As DependencyProperty =
        DependencyProperty.Register("ShowOnlyWorkingDays",
                                    GetType(Boolean), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(False,
                                      FrameworkPropertyMetadataOptions.None,
                                      AddressOf OnShowOnlyWorkingDaysChanged))

    Public Property ShowOnlyWorkingDays As Boolean
        Get
            ' CBool unboxes the stored Boolean.
            Return CBool(GetValue(ShowOnlyWorkingDaysProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowOnlyWorkingDaysProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Context menu meant for the cells, defaulting to Nothing. Replacing it raises
    ''' CellContextMenuChanged.
    ''' </summary>
    Public Shared ReadOnly CellContextMenuProperty As DependencyProperty =
        DependencyProperty.Register("CellContextMenu",
                                    GetType(ContextMenu), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(Nothing,
                                      FrameworkPropertyMetadataOptions.None,
                                      AddressOf OnCellContextMenuChanged))

    Public Property CellContextMenu As ContextMenu
        Get
            Return DirectCast(GetValue(CellContextMenuProperty), ContextMenu)
        End Get
        Set(value As ContextMenu)
            SetValue(CellContextMenuProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' First day of the week, defaulting to Monday, which matches WeekEndsAt's Sunday default. The
    ''' callback runs only when the value changes, so WeekEndsAt is recomputed only after
    ''' WeekStartsAt is set. Changing this default means changing WeekEndsAt's default by hand as
    ''' well.
    ''' </summary>
    Public Shared ReadOnly WeekStartsAtProperty As DependencyProperty =
        DependencyProperty.Register("WeekStartsAt",
                                    GetType(DayOfWeek), GetType(WeeklyPeriodTimelineVisualizerControl),
        New FrameworkPropertyMetadata(DayOfWeek.Monday,
                                      FrameworkPropertyMetadataOptions.None,
                                      AddressOf OnWeekStartsAtChanged))
    Public Property WeekStartsAt As DayOfWeek
        Get
            ' CType converts the boxed DayOfWeek back to the enum.
            Return CType(GetValue(WeekStartsAtProperty), DayOfWeek)
        End Get
        Set(value As DayOfWeek)
            SetValue(WeekStartsAtProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Private key for the read-only WeekEndsAt. Only code holding the key can set it, which here
    ''' is OnWeekStartsAtChanged; outside code and bindings can only read it. The metadata carries
    ''' the change callback and no options.
    ''' </summary>
    Private Shared ReadOnly WeekEndsAtPropertyKey As DependencyPropertyKey =
        DependencyProperty.RegisterReadOnly("WeekEndsAt",
                                            GetType(DayOfWeek), GetType(WeeklyPeriodTimelineVisualizerControl),
                                            New FrameworkPropertyMetadata(DayOfWeek.Sunday,
                                                                          New PropertyChangedCallback(AddressOf OnWeekEndsAtChanged)))

    ''' <summary>
    ''' Public identifier taken from the key, used for GetValue, bindings and property lookups.
    ''' </summary>
    Public Shared ReadOnly WeekEndsAtProperty As DependencyProperty = WeekEndsAtPropertyKey.DependencyProperty
    ''' <summary>
    ''' There is no setter because the value is always derived from WeekStartsAt.
    ''' </summary>
    Public ReadOnly Property WeekEndsAt As DayOfWeek
        Get
            Return CType(GetValue(WeekEndsAtProperty), DayOfWeek)
        End Get
    End Property

    ''' <summary>
    ''' Length of one time unit. TimeSpan(days, hours, minutes, seconds) with (1, 0, 0, 0) gives a
    ''' default of one day.
    ''' </summary>
    Public Shared ReadOnly TimeUnitProperty As DependencyProperty =
        DependencyProperty.Register("TimeUnit",
            GetType(TimeSpan), GetType(WeeklyPeriodTimelineVisualizerControl),
                    New FrameworkPropertyMetadata(New TimeSpan(1, 0, 0, 0),
                                     FrameworkPropertyMetadataOptions.None,
                                     AddressOf OnTimeUnitChanged))

    Public Property TimeUnit As TimeSpan
        Get
            ' Read into Object first so the stored value can be tested for Nothing before
            ' conversion.
            Dim tmp As Object = GetValue(TimeUnitProperty)
            ' Falls back to TimeSpan.Zero when GetValue yields Nothing, so callers always receive
            ' a TimeSpan.
            Return If(tmp Is Nothing, TimeSpan.Zero, DirectCast(tmp, TimeSpan))
        End Get
        Set(value As TimeSpan)
            SetValue(TimeUnitProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Font settings, defaulting to the shared DefaultFontInfo instance. Changing the property
    ''' raises FontInfoChanged.
    ''' </summary>
    Public Shared ReadOnly FontInfoProperty As DependencyProperty =
        DependencyProperty.Register("FontInfo",
    GetType(FontInfo), GetType(WeeklyPeriodTimelineVisualizerControl),
                    New FrameworkPropertyMetadata(DefaultFontInfo,
                                     FrameworkPropertyMetadataOptions.None,
                                     AddressOf OnFontInfoChanged))

    Public Property FontInfo As FontInfo
        Get
            Return DirectCast(GetValue(FontInfoProperty), FontInfo)
        End Get
        Set(value As FontInfo)
            SetValue(FontInfoProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Style for the event items. It has no change callback, so no routed event reports changes to
    ''' it.
    ''' </summary>
    Public Shared ReadOnly EventItemControlStyleProperty As DependencyProperty =
               DependencyProperty.Register("EventItemControlStyle",
           GetType(Style), GetType(WeeklyPeriodTimelineVisualizerControl),
                           New FrameworkPropertyMetadata(Nothing,
                                            FrameworkPropertyMetadataOptions.None))

    Public Property EventItemControlStyle As Style
        Get
            ' Returns Nothing until a style is assigned.
            Return DirectCast(GetValue(EventItemControlStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(EventItemControlStyleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shared callback pattern used by every property below. WPF passes the owner as
    ''' DependencyObject; the Object.Equals guard skips raising when old and new values compare
    ''' equal; the CType cast is valid because each property is registered for this control type.
    ''' </summary>
    Private Shared Sub OnFontInfoChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            ' Hands off to the instance method, which raises the bubbling FontInfoChanged event.
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnFontInfoChanged()
        End If
    End Sub

    ''' <summary>
    ''' For Booleans, Object.Equals compares the boxed values, so only a real True/False flip gets
    ''' past the guard.
    ''' </summary>
    Private Shared Sub OnShowOnlyWorkingDaysChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnShowOnlyWorkingDaysChanged()
        End If
    End Sub

    ''' <summary>
    ''' Object.Equals uses the event object's own Equals. If ISchedulableEvent implementations
    ''' override it, selecting an equal but distinct object raises no SelectedEventChanged.
    ''' </summary>
    Private Shared Sub OnSelectedEventChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnSelectedEventChanged()
        End If
    End Sub

    ''' <summary>
    ''' Boxed TimeSpans compare by value, so assigning another one-day TimeSpan over the default
    ''' raises nothing.
    ''' </summary>
    Private Shared Sub OnTimeUnitChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnTimeUnitChanged()
        End If
    End Sub

    ''' <summary>
    ''' DateTimes compare by value, so a date that differs only in its time of day still counts as a
    ''' change and raises SelectedTimeChanged.
    ''' </summary>
    Private Shared Sub OnSelectedTimeChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnSelectedTimeChanged()
        End If
    End Sub

    ''' <summary>
    ''' Runs after each cell click, drag or right-click that lands on a new group. Clicking another
    ''' cell in the same row leaves the group unchanged and raises nothing.
    ''' </summary>
    Private Shared Sub OnSelectedGroupChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnSelectedGroupChanged()
        End If
    End Sub

    ''' <summary>
    ''' Assigning the same collection object again compares equal, so no HeadersSourceChanged is
    ''' raised.
    ''' </summary>
    Private Shared Sub OnHeadersSourceChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnHeadersSourceChanged()
        End If
    End Sub

    ''' <summary>
    ''' Forwards a replaced rows collection to OnTimelinesSourceChanged.
    ''' </summary>
    Private Shared Sub OnTimelinesSourceChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnTimelinesSourceChanged()
        End If
    End Sub

    ''' <summary>
    ''' Start date changes go to OnStartTimeVisualizedChanged; the end date is not adjusted here.
    ''' </summary>
    Private Shared Sub OnStartTimeVisualizedChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnStartTimeVisualizedChanged()
        End If
    End Sub

    ''' <summary>
    ''' End date changes are handled on their own. Nothing here keeps the end date at or after the
    ''' start date.
    ''' </summary>
    Private Shared Sub OnEndTimeVisualizedChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnEndTimeVisualizedChanged()
        End If
    End Sub

    ''' <summary>
    ''' Replacing or clearing the cell context menu raises CellContextMenuChanged.
    ''' </summary>
    Private Shared Sub OnCellContextMenuChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnCellContextMenuChanged()
        End If
    End Sub

    ''' <summary>
    ''' Brushes pass the guard whenever Object.Equals reports old and new as different.
    ''' </summary>
    Private Shared Sub OnCurrentDayColumnColorChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnCurrentDayColumnColorChanged()
        End If
    End Sub

    ''' <summary>
    ''' Forwards to OnWeekendDayColumnColorChanged under the same brush comparison.
    ''' </summary>
    Private Shared Sub OnWeekendDayColumnColorChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnWeekendDayColumnColorChanged()
        End If
    End Sub

    ''' <summary>
    ''' Doubles compare by value, so setting 115.0 over the default raises nothing.
    ''' </summary>
    Private Shared Sub OnColumnWidthChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnColumnWidthChanged()
        End If
    End Sub

    ''' <summary>
    ''' Forwards MinRowHeight changes to their routed event.
    ''' </summary>
    Private Shared Sub OnMinRowHeightChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnMinRowHeightChanged()
        End If
    End Sub

    ''' <summary>
    ''' The instance method both recomputes WeekEndsAt and raises WeekStartsAtChanged.
    ''' </summary>
    Private Shared Sub OnWeekStartsAtChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnWeekStartsAtChanged()
        End If
    End Sub

    ''' <summary>
    ''' Reached only through the key-based SetValue in OnWeekStartsAtChanged. For example, moving
    ''' the start from Monday to Tuesday moves the end from Sunday to Monday.
    ''' </summary>
    Private Shared Sub OnWeekEndsAtChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, WeeklyPeriodTimelineVisualizerControl).OnWeekEndsAtChanged()
        End If
    End Sub

#End Region

#Region "Routed Events"

#Region "Bubbles up (through all controls containing ours)"

#Region "Property Changed Events"

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly FontInfoChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("FontInfoChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event FontInfoChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' The handler is stored on this element under the routed event ID. Because the event
            ' bubbles, ancestors that attach handlers for the same ID are also reached.
            [AddHandler](FontInfoChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            ' Removing a handler that was never added leaves the handler store unchanged.
            [RemoveHandler](FontInfoChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            ' The sender argument is ignored. Routing depends only on e, and WPF makes this
            ' control the Source when e has none.
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' The arguments carry no old or new value, so handlers must read FontInfo from the control
    ''' themselves. The event starts here and moves up the element tree.
    ''' </summary>
    Protected Sub OnFontInfoChanged()
        'The FontInfo property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.FontInfoChangedEvent)
        ' MyBase.RaiseEvent calls UIElement.RaiseEvent directly rather than the custom event's
        ' RaiseEvent accessor.
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly ShowOnlyWorkingDaysChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("ShowOnlyWorkingDaysChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event ShowOnlyWorkingDaysChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the ShowOnlyWorkingDaysChanged ID; attaching from XAML works the same
            ' way on this control or on an ancestor.
            [AddHandler](ShowOnlyWorkingDaysChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](ShowOnlyWorkingDaysChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            ' Any sender passed to RaiseEvent is discarded here, as with the other custom events.
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised only after the Boolean actually flips, so a handler can read ShowOnlyWorkingDays and
    ''' get the new state.
    ''' </summary>
    Protected Sub OnShowOnlyWorkingDaysChanged()
        'The ShowOnlyWorkingDays property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.ShowOnlyWorkingDaysChangedEvent)
        ' The event continues up through the ancestors unless a handler sets Handled.
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly SelectedEventChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("SelectedEventChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event SelectedEventChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Handlers receive plain RoutedEventArgs, not the selected event.
            [AddHandler](SelectedEventChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](SelectedEventChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised for mouse-driven selection and for changes that arrive through a two-way binding
    ''' alike, so handlers cannot tell the two apart.
    ''' </summary>
    Protected Sub OnSelectedEventChanged()
        'The SelectedEvent property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.SelectedEventChangedEvent)
        ' Raised synchronously inside the property change, so handlers run before the code that
        ' set SelectedEvent continues.
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly TimeUnitChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("TimeUnitChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event TimeUnitChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the TimeUnitChanged ID.
            [AddHandler](TimeUnitChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](TimeUnitChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Handlers read the new unit through TimeUnit, which returns TimeSpan.Zero if nothing is
    ''' stored.
    ''' </summary>
    Protected Sub OnTimeUnitChanged()
        'The TimeUnit property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.TimeUnitChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly SelectedTimeChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("SelectedTimeChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event SelectedTimeChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the SelectedTimeChanged ID.
            [AddHandler](SelectedTimeChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](SelectedTimeChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' A cell handler sets SelectedTime before SelectedGroup. When this event fires from a cell
    ''' click, SelectedGroup still holds the previous row's group.
    ''' </summary>
    Protected Sub OnSelectedTimeChanged()
        'The SelectedTime property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.SelectedTimeChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly SelectedGroupChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("SelectedGroupChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event SelectedGroupChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the SelectedGroupChanged ID.
            [AddHandler](SelectedGroupChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](SelectedGroupChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' From a cell click this event comes after SelectedTimeChanged, so handlers here see both
    ''' values already updated.
    ''' </summary>
    Protected Sub OnSelectedGroupChanged()
        'The SelectedGroup property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.SelectedGroupChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly HeadersSourceChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("HeadersSourceChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event HeadersSourceChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the HeadersSourceChanged ID.
            [AddHandler](HeadersSourceChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](HeadersSourceChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Signals that a different headers collection object was assigned; it says nothing about item
    ''' changes inside one collection.
    ''' </summary>
    Protected Sub OnHeadersSourceChanged()
        'The HeadersSource property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.HeadersSourceChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly TimelinesSourceChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("TimelinesSourceChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event TimelinesSourceChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the TimelinesSourceChanged ID.
            [AddHandler](TimelinesSourceChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](TimelinesSourceChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Signals that a different rows collection object was assigned.
    ''' </summary>
    Protected Sub OnTimelinesSourceChanged()
        'The TimelinesSource property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.TimelinesSourceChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly StartTimeVisualizedChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("StartTimeVisualizedChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event StartTimeVisualizedChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the StartTimeVisualizedChanged ID.
            [AddHandler](StartTimeVisualizedChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](StartTimeVisualizedChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised on its own, with no matching EndTimeVisualized change, so handlers may see a start
    ''' date later than the end date.
    ''' </summary>
    Protected Sub OnStartTimeVisualizedChanged()
        'The StartTimeVisualized property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.StartTimeVisualizedChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly WeekStartsAtChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("WeekStartsAtChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event WeekStartsAtChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the WeekStartsAtChanged ID.
            [AddHandler](WeekStartsAtChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](WeekStartsAtChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Keeps WeekEndsAt one day before WeekStartsAt, then announces the new start.
    ''' </summary>
    Protected Sub OnWeekStartsAtChanged()
        'The WeekStartsAt property changed
        If Me.WeekStartsAt = DayOfWeek.Sunday Then
            ' Sunday is 0, and the general formula below would give -1, which is outside the
            ' DayOfWeek range. A week starting Sunday is therefore set to end on Saturday (6)
            ' explicitly.
            Me.SetValue(WeekEndsAtPropertyKey, DayOfWeek.Saturday)
        Else
            ' Adding 6 and subtracting 7 reduces to one day before the start: Monday (1) gives 0
            ' (Sunday), Wednesday (3) gives 2 (Tuesday), and Saturday (6) gives 5 (Friday). Each
            ' start maps to a different end, so this SetValue always changes WeekEndsAt and raises
            ' WeekEndsAtChanged before the event below.
            Me.SetValue(WeekEndsAtPropertyKey, CType(CInt(Me.WeekStartsAt) + 6 - 7, DayOfWeek))
        End If

        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.WeekStartsAtChangedEvent)
        ' Raised after WeekEndsAt is updated, so handlers read a matching start and end pair.
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly WeekEndsAtChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("WeekEndsAtChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event WeekEndsAtChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the WeekEndsAtChanged ID; it works even though the property itself is
            ' read-only.
            [AddHandler](WeekEndsAtChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](WeekEndsAtChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Fires only as a result of WeekStartsAt changing, never from outside code.
    ''' </summary>
    Protected Sub OnWeekEndsAtChanged()
        'The WeekEndsAt property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.WeekEndsAtChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly EndTimeVisualizedChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("EndTimeVisualizedChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event EndTimeVisualizedChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the EndTimeVisualizedChanged ID.
            [AddHandler](EndTimeVisualizedChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](EndTimeVisualizedChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Handlers read EndTimeVisualized to get the new end date.
    ''' </summary>
    Protected Sub OnEndTimeVisualizedChanged()
        'The EndTimeVisualized property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.EndTimeVisualizedChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly CurrentDayColumnColorChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("CurrentDayColumnColorChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event CurrentDayColumnColorChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the CurrentDayColumnColorChanged ID.
            [AddHandler](CurrentDayColumnColorChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](CurrentDayColumnColorChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised when a different brush is assigned for the current day's column.
    ''' </summary>
    Protected Sub OnCurrentDayColumnColorChanged()
        'The CurrentDayColumnColor property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.CurrentDayColumnColorChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly WeekendDayColumnColorChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("WeekendDayColumnColorChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event WeekendDayColumnColorChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the WeekendDayColumnColorChanged ID.
            [AddHandler](WeekendDayColumnColorChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](WeekendDayColumnColorChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised when a different brush is assigned for weekend columns.
    ''' </summary>
    Protected Sub OnWeekendDayColumnColorChanged()
        'The WeekendDayColumnColor property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.WeekendDayColumnColorChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly ColumnWidthChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("ColumnWidthChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event ColumnWidthChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the ColumnWidthChanged ID.
            [AddHandler](ColumnWidthChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](ColumnWidthChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Handlers read ColumnWidth for the new width.
    ''' </summary>
    Protected Sub OnColumnWidthChanged()
        'The ColumnWidth property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.ColumnWidthChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly MinRowHeightChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("MinRowHeightChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event MinRowHeightChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the MinRowHeightChanged ID.
            [AddHandler](MinRowHeightChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](MinRowHeightChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Handlers read MinRowHeight for the new minimum.
    ''' </summary>
    Protected Sub OnMinRowHeightChanged()
        'The MinRowHeight property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.MinRowHeightChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    'Create a custom routed event by first registering a RoutedEventID
    'This event uses the bubbling routing strategy
    Public Shared ReadOnly CellContextMenuChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("CellContextMenuChanged",
                                         RoutingStrategy.Bubble,
                                     GetType(RoutedEventHandler),
                                     GetType(WeeklyPeriodTimelineVisualizerControl))

    'Provide CLR accessors for the event
    Public Custom Event CellContextMenuChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Attaches to the CellContextMenuChanged ID.
            [AddHandler](CellContextMenuChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](CellContextMenuChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised for a new menu and also when the menu is cleared to Nothing.
    ''' </summary>
    Protected Sub OnCellContextMenuChanged()
        'The CellContextMenu property changed
        'Now, raise the event to alert subscribers of the fact
        Dim newEventArgs As New RoutedEventArgs(WeeklyPeriodTimelineVisualizerControl.CellContextMenuChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

#End Region

#End Region

#End Region

#Region "Events"

    ''' <summary>
    ''' Plain CLR event rather than a routed one, so only handlers attached directly to this control
    ''' receive it. Its MouseEventHandler signature accepts the MouseButtonEventArgs of the double
    ''' click.
    ''' </summary>
    Public Event EventMouseDoubleClick As MouseEventHandler

    ''' <summary>
    ''' Republishes a double click on an event item as EventMouseDoubleClick. It does not change
    ''' SelectedEvent itself.
    ''' </summary>
    Private Sub EventItemControl_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' The control is passed as sender in place of the clicked element; e still carries the
        ' original source. The raise is wrapped in a lambda and handed to
        ' RaiseEventHelper.SafeRaiseEvent.
        RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent EventMouseDoubleClick(Me, e))
    End Sub

    ''' <summary>
    ''' Releasing the left button over an event item makes that item's ISchedulableEvent the
    ''' selection.
    ''' </summary>
    Private Sub EventItemControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' The handler returns early unless ChangedButton is Left, so other buttons never change
        ' the selection.
        If e.ChangedButton <> MouseButton.Left Then
            'Stop other button from triggering the change
            Return
        End If

        ' TryCast yields Nothing for senders that are not FrameworkElements, which are then
        ' ignored.
        Dim elem As FrameworkElement = TryCast(sender, FrameworkElement)

        If elem IsNot Nothing Then
            ' The element's DataContext is the data item it displays. Items that are not
            ' ISchedulableEvent leave the selection unchanged.
            Dim evt As ISchedulableEvent = TryCast(elem.DataContext, ISchedulableEvent)

            If evt IsNot Nothing Then
                ' Setting the property runs OnSelectedEventChanged, raises SelectedEventChanged
                ' and pushes the value through any two-way binding.
                Me.SelectedEvent = evt
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects an event item on right button down. As a preview handler it runs before bubbling
    ''' right-button handlers and before the button is released, so later right-click handling sees
    ''' the new SelectedEvent.
    ''' </summary>
    Private Sub EventItemControl_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim elem As FrameworkElement = TryCast(sender, FrameworkElement)

        ' Non-FrameworkElement senders exit before the DataContext is read.
        If elem Is Nothing Then
            Return
        End If

        Dim evt As ISchedulableEvent = TryCast(elem.DataContext, ISchedulableEvent)

        ' A DataContext that is not an event leaves the current selection in place.
        If evt IsNot Nothing Then
            Me.SelectedEvent = evt
        End If
    End Sub

    ''' <summary>
    ''' A left click on an empty cell selects the cell's time and its row's group. The cell's
    ''' DataContext must be a Header, and the ItemsControl returned by UIHelper.FindVisualParent for
    ''' the cell must hold a Timeline.
    ''' </summary>
    Private Sub Cell_MouseLeftButtonUp(sender As Object, e As MouseEventArgs)
        Dim cell As FrameworkElement = TryCast(sender, FrameworkElement)

        If cell Is Nothing Then
            Return
        End If

        ' The ItemsControl found from the cell supplies the row data that the cell itself does not
        ' carry.
        Dim itemsControl As ItemsControl = Ixtelix.Windows.Tools.UIHelper.FindVisualParent(Of ItemsControl)(cell)

        If itemsControl Is Nothing Then
            Return
        End If

        ' Without a Timeline DataContext on that ItemsControl, the handler returns and neither
        ' selection property changes.
        Dim timeline As Timeline = TryCast(itemsControl.DataContext, Timeline)

        If timeline Is Nothing Then
            Return
        End If

        ' The cell's own DataContext supplies the column; without a Header, nothing is selected.
        Dim header As Header = TryCast(cell.DataContext, Header)

        If header Is Nothing Then
            Return
        End If

        ' Time is set first and raises SelectedTimeChanged at once, while SelectedGroup still
        ' holds the old row's group.
        Me.SelectedTime = header.HeaderTime
        ' The group is set second; if the same row is clicked again, the equality guard suppresses
        ' SelectedGroupChanged.
        Me.SelectedGroup = timeline.Group
    End Sub

    ''' <summary>
    ''' Applies the cell lookup to drag events, so SelectedTime and SelectedGroup follow the pointer
    ''' over cells during a drag. The DragEventArgs are not read, and no drop effect is set here.
    ''' </summary>
    Private Sub UpdateOnDrag(sender As Object, e As DragEventArgs)
        Dim cell As FrameworkElement = TryCast(sender, FrameworkElement)

        If cell Is Nothing Then
            Return
        End If

        ' Same lookup as the click handler: the ItemsControl found from the cell must carry the
        ' row's Timeline.
        Dim itemsControl As ItemsControl = Ixtelix.Windows.Tools.UIHelper.FindVisualParent(Of ItemsControl)(cell)

        If itemsControl Is Nothing Then
            Return
        End If

        ' Dragging over something whose ItemsControl is not a Timeline leaves the selection
        ' unchanged.
        Dim timeline As Timeline = TryCast(itemsControl.DataContext, Timeline)

        If timeline Is Nothing Then
            Return
        End If

        ' The cell under the pointer must display a Header for a time to be taken from it.
        Dim header As Header = TryCast(cell.DataContext, Header)

        If header Is Nothing Then
            Return
        End If

        ' As in the click handler, time is set before group, so each update raises
        ' SelectedTimeChanged ahead of SelectedGroupChanged.
        Me.SelectedTime = header.HeaderTime
        Me.SelectedGroup = timeline.Group
    End Sub

    ''' <summary>
    ''' Sets SelectedEvent from the sender's DataContext whenever it runs, with no button check, so
    ''' the pointer alone can change the selection.
    ''' </summary>
    Private Sub UpdateSelectedEventOnEnter(sender As Object, e As MouseEventArgs)
        Dim elem As FrameworkElement = TryCast(sender, FrameworkElement)

        If elem IsNot Nothing Then
            ' Only ISchedulableEvent data is taken; any other DataContext keeps the current
            ' selection.
            Dim evt As ISchedulableEvent = TryCast(elem.DataContext, ISchedulableEvent)

            If evt IsNot Nothing Then
                ' This writes through the two-way binding, so the bound data follows the pointer
                ' as well.
                Me.SelectedEvent = evt
            End If
        End If
    End Sub

    ''' <summary>
    ''' Right button down on a cell selects its time and group before the button is released, so a
    ''' later cell context menu can read SelectedTime and SelectedGroup.
    ''' </summary>
    Private Sub Cell_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim cell As FrameworkElement = TryCast(sender, FrameworkElement)

        If cell Is Nothing Then
            Return
        End If

        ' Same lookup as the left-click handler, resolving the row through the cell's
        ' ItemsControl.
        Dim itemsControl As ItemsControl = Ixtelix.Windows.Tools.UIHelper.FindVisualParent(Of ItemsControl)(cell)

        If itemsControl Is Nothing Then
            Return
        End If

        ' A missing Timeline ends the handler without touching the selection.
        Dim timeline As Timeline = TryCast(itemsControl.DataContext, Timeline)

        If timeline Is Nothing Then
            Return
        End If

        ' A missing Header ends the handler without touching the selection.
        Dim header As Header = TryCast(cell.DataContext, Header)

        If header Is Nothing Then
            Return
        End If

        ' Time before group here too, matching the other cell handlers, so SelectedTimeChanged
        ' handlers see the previous group.
        Me.SelectedTime = header.HeaderTime
        ' Completes the selection; an unchanged group raises no event because of the equality
        ' guard.
        Me.SelectedGroup = timeline.Group
    End Sub

#End Region

End Class
