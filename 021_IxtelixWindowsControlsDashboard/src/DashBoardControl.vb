' Turns two bound collections into schedule rows. GroupsSource gives one Timeline per group, and
' ShowUngroupedEvents adds one more randomly coloured line, which ItemsSource fills with the
' events that no group line already holds. All lines live in one shared timelines collection that
' the group-name ItemsControl and both visualizers read, so GenerateTimelines must run before
' GroupEvents, which searches those lines. Each static property callback drops equal old and new
' values and hands off to an instance method that may rebuild before raising its routed event.
' Observable sources are watched through weak CollectionChanged handlers, and the three selection
' properties clear one another.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Runtime.CompilerServices

''' <summary>
''' A UserControl laid out as a header row, a group-name column as wide as ColumnWidth, and a
''' timelines area. That area holds a daily and a weekly visualizer in the same cell. Its
''' settings are dependency properties, which the XAML binds onto the header and the visualizers.
''' In code most of them only raise a bubbling routed event named after the property plus
''' "Changed", and only when the value really changes.
''' </summary>
Public Class DashBoardControl

#Region "Dependency Properties Definitions"

    ''' <summary>
    ''' Every instance that never sets FontInfo shares this one object as its default: Segoe UI at
    ''' size 10. It must stay declared above FontInfoProperty, because shared fields are initialized
    ''' in declaration order and that registration reads it through DefaultFontInfo; placed below,
    ''' the registered default would be Nothing.
    ''' </summary>
    Private Shared _DefaultFontInfo As New Tools.FontInfo(New System.Windows.Media.FontFamily("Segoe UI"), 10)

    ' HourSubdivision DP Definition
    Public Shared ReadOnly HourSubdivisionProperty As DependencyProperty = DependencyProperty.
        Register("HourSubdivision", GetType(HourSubdivision), GetType(DashBoardControl),
        New FrameworkPropertyMetadata(HourSubdivision.None, FrameworkPropertyMetadataOptions.None,
        AddressOf OnHourSubdivisionChanged))

    ' DaySubdivision DP Definition
    Public Shared ReadOnly DaySubdivisionProperty As DependencyProperty = DependencyProperty.
        Register("DaySubdivision", GetType(DaySubdivision), GetType(DashBoardControl),
        New FrameworkPropertyMetadata(DaySubdivision.None, FrameworkPropertyMetadataOptions.None,
        AddressOf OnDaySubdivisionChanged))

    ''' <summary>
    ''' BindsTwoWayByDefault lets a plain binding in the host write the selection back to its
    ''' source. That includes the Nothing stored here when OnSelectedTimeChanged or
    ''' OnSelectedGroupChanged clears the event selection.
    ''' </summary>
    Public Shared ReadOnly SelectedEventProperty As DependencyProperty = DependencyProperty.Register("SelectedEvent",
        GetType(ISchedulableEvent), GetType(DashBoardControl), New FrameworkPropertyMetadata(Nothing,
                                    FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedEventChanged))

    ''' <summary>
    ''' DateTime.MinValue is what VB's Nothing means for a DateTime. The default, an assignment of
    ''' Nothing, and the "no time selected" test in OnSelectedTimeChanged therefore all refer to the
    ''' same value.
    ''' </summary>
    Public Shared ReadOnly SelectedTimeProperty As DependencyProperty = DependencyProperty.Register("SelectedTime",
        GetType(DateTime), GetType(DashBoardControl), New FrameworkPropertyMetadata(DateTime.MinValue,
                                    FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedTimeChanged))

    ''' <summary>
    ''' Two-way by default like SelectedEvent. A group selection can coexist with a time selection,
    ''' but a selected event clears it.
    ''' </summary>
    Public Shared ReadOnly SelectedGroupProperty As DependencyProperty = DependencyProperty.Register("SelectedGroup",
        GetType(ISchedulableGroup), GetType(DashBoardControl), New FrameworkPropertyMetadata(Nothing,
                                    FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedGroupChanged))


    ''' <summary>
    ''' Elements must be ISchedulableGroup, because GenerateTimelines casts each one and the cast
    ''' throws on any other type. Nothing is allowed and simply yields no group lines.
    ''' </summary>
    Public Shared ReadOnly GroupsSourceProperty As DependencyProperty = DependencyProperty.Register("GroupsSource",
        GetType(IEnumerable), GetType(DashBoardControl), New FrameworkPropertyMetadata(Nothing,
                                    FrameworkPropertyMetadataOptions.None, AddressOf OnGroupsSourceChanged))


    ''' <summary>
    ''' Date.Today is read once, when the class's shared fields are set up. An instance created
    ''' after midnight therefore still starts from the earlier day unless the value is assigned.
    ''' </summary>
    Public Shared ReadOnly StartTimeVisualizedProperty As DependencyProperty = DependencyProperty.Register("StartTimeVisualized",
        GetType(DateTime), GetType(DashBoardControl), New FrameworkPropertyMetadata(Date.Today,
                                    FrameworkPropertyMetadataOptions.None, AddressOf OnStartTimeVisualizedChanged))

    ''' <summary>
    ''' Uses the same one-time Date.Today default as the start, so by default the visualized range
    ''' begins and ends on one day.
    ''' </summary>
    Public Shared ReadOnly EndTimeVisualizedProperty As DependencyProperty = DependencyProperty.Register("EndTimeVisualized",
        GetType(DateTime), GetType(DashBoardControl), New FrameworkPropertyMetadata(Date.Today,
                                    FrameworkPropertyMetadataOptions.None, AddressOf OnEndTimeVisualizedChanged))

    ''' <summary>
    ''' Midnight. Together with the 23:00 end below, the default daily range runs from 00:00 to
    ''' 23:00.
    ''' </summary>
    Public Shared ReadOnly DailyStartTimeShownProperty As DependencyProperty = DependencyProperty.Register("DailyStartTimeShown",
        GetType(TimeSpan), GetType(DashBoardControl), New FrameworkPropertyMetadata(TimeSpan.Zero,
                                    FrameworkPropertyMetadataOptions.None, AddressOf OnDailyStartTimeShownChanged))

    ''' <summary>
    ''' Zero plus a 23-hour TimeSpan gives 23:00:00, an hour before the end of the day.
    ''' </summary>
    Public Shared ReadOnly DailyEndTimeShownProperty As DependencyProperty = DependencyProperty.Register("DailyEndTimeShown",
        GetType(TimeSpan), GetType(DashBoardControl), New FrameworkPropertyMetadata(TimeSpan.Zero.Add(New TimeSpan(23, 0, 0)),
                                    FrameworkPropertyMetadataOptions.None, AddressOf OnDailyEndTimeShownChanged))

    ''' <summary>
    ''' Elements must be ISchedulableEvent, because GroupEvents casts every one of them and the cast
    ''' throws on any other type.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource",
        GetType(IEnumerable), GetType(DashBoardControl), New FrameworkPropertyMetadata(Nothing,
                                    FrameworkPropertyMetadataOptions.None, AddressOf OnItemsSourceChanged))


    ''' <summary>
    ''' The callback only raises CellContextMenuChanged; the code here does nothing else with the
    ''' menu.
    ''' </summary>
    Public Shared ReadOnly CellContextMenuProperty As DependencyProperty = DependencyProperty.Register("CellContextMenu",
        GetType(ContextMenu), GetType(DashBoardControl), New FrameworkPropertyMetadata(Nothing,
                                    FrameworkPropertyMetadataOptions.None, AddressOf OnCellContextMenuChanged))


    ''' <summary>
    ''' True by default, so a new control already holds one empty ungrouped line once the
    ''' constructor has run. Changing the flag rebuilds every line, not only the ungrouped one.
    ''' </summary>
    Public Shared ReadOnly ShowUngroupedEventsProperty As DependencyProperty = DependencyProperty.Register("ShowUngroupedEvents",
        GetType(Boolean), GetType(DashBoardControl), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.None,
                                     AddressOf OnShowUngroupedEventsChanged))

    ''' <summary>
    ''' The callback only raises GroupDaysInWeeksChanged; code-behind does not read this value.
    ''' </summary>
    Public Shared ReadOnly GroupDaysInWeeksProperty As DependencyProperty = DependencyProperty.Register("GroupDaysInWeeks",
        GetType(Boolean), GetType(DashBoardControl), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.None,
                                     AddressOf OnGroupDaysInWeeksChanged))

    ''' <summary>
    ''' Registered without a callback, so unlike its neighbours it raises no routed event when it
    ''' changes.
    ''' </summary>
    Public Shared ReadOnly ShowGroupHeadersProperty As DependencyProperty = DependencyProperty.Register("ShowGroupHeaders",
        GetType(Boolean), GetType(DashBoardControl), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.None))

    ''' <summary>
    ''' False by default. Callbacks do not run for defaults, so until the value first changes the
    ''' two visualizers keep whatever visibility the markup gives them.
    ''' </summary>
    Public Shared ReadOnly UseDayTimeUnitProperty As DependencyProperty = DependencyProperty.Register("UseDayTimeUnit",
        GetType(Boolean), GetType(DashBoardControl), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.None,
                                     AddressOf OnUseDayTimeUnitChanged))

    ''' <summary>
    ''' The callback only raises ShowOnlyWorkingDaysChanged; no filtering of days happens in
    ''' code-behind.
    ''' </summary>
    Public Shared ReadOnly ShowOnlyWorkingDaysProperty As DependencyProperty = DependencyProperty.Register("ShowOnlyWorkingDays",
        GetType(Boolean), GetType(DashBoardControl), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.None,
                                    AddressOf OnShowOnlyWorkingDaysChanged))

    ''' <summary>
    ''' 115 device-independent pixels by default. The callback announces the change but performs no
    ''' layout itself.
    ''' </summary>
    Public Shared ReadOnly ColumnWidthProperty As DependencyProperty = DependencyProperty.Register("ColumnWidth",
        GetType(Double), GetType(DashBoardControl),
        New FrameworkPropertyMetadata(115.0R, FrameworkPropertyMetadataOptions.None,
        AddressOf OnColumnWidthChanged))


    ''' <summary>
    ''' 50 by default. Like the other layout values, it is only stored and announced here.
    ''' </summary>
    Public Shared ReadOnly MinRowHeightProperty As DependencyProperty = DependencyProperty.Register("MinRowHeight",
        GetType(Double), GetType(DashBoardControl),
        New FrameworkPropertyMetadata(50.0R, FrameworkPropertyMetadataOptions.None,
        AddressOf OnMinRowHeightChanged))


    ''' <summary>
    ''' Monday by default. The callback only raises WeekStartsAtChanged.
    ''' </summary>
    Public Shared ReadOnly WeekStartsAtProperty As DependencyProperty = DependencyProperty.Register("WeekStartsAt",
        GetType(DayOfWeek), GetType(DashBoardControl),
        New FrameworkPropertyMetadata(DayOfWeek.Monday, FrameworkPropertyMetadataOptions.None,
        AddressOf OnWeekStartsAtChanged))


    ''' <summary>
    ''' The default is a single Transparent brush shared by every control, so the current-day column
    ''' shows no tint until a brush is assigned.
    ''' </summary>
    Public Shared ReadOnly CurrentDayColumnColorProperty As DependencyProperty = DependencyProperty.Register("CurrentDayColumnColor",
        GetType(SolidColorBrush), GetType(DashBoardControl),
        New FrameworkPropertyMetadata(New SolidColorBrush(Colors.Transparent), FrameworkPropertyMetadataOptions.None,
        AddressOf OnCurrentDayColumnColorChanged))

    ''' <summary>
    ''' Has the same shared Transparent default as the current-day brush, so weekend columns look
    ''' like any other until a brush is given.
    ''' </summary>
    Public Shared ReadOnly WeekendDayColumnColorProperty As DependencyProperty = DependencyProperty.Register("WeekendDayColumnColor",
        GetType(SolidColorBrush), GetType(DashBoardControl),
        New FrameworkPropertyMetadata(New SolidColorBrush(Colors.Transparent), FrameworkPropertyMetadataOptions.None,
        AddressOf OnWeekendDayColumnColorChanged))

    ''' <summary>
    ''' Reads DefaultFontInfo at registration, so every control without its own FontInfo refers to
    ''' that same object.
    ''' </summary>
    Public Shared ReadOnly FontInfoProperty As DependencyProperty = DependencyProperty.Register("FontInfo",
        GetType(Tools.FontInfo), GetType(DashBoardControl),
        New FrameworkPropertyMetadata(DefaultFontInfo, FrameworkPropertyMetadataOptions.None,
        AddressOf OnFontInfoChanged))

    ''' <summary>
    ''' No callback. The constructor assigns the theme's DefaultEventItemControlStyle as a local
    ''' value, and later assignments replace it without raising any routed event.
    ''' </summary>
    Public Shared ReadOnly EventItemControlStyleProperty As DependencyProperty = DependencyProperty.Register("EventItemControlStyle",
        GetType(Style), GetType(DashBoardControl), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))

#End Region

#Region "Routed Events Definitions"


    ''' <summary>
    ''' Every callback below follows this pattern. It skips when old and new compare equal under
    ''' Object.Equals; otherwise it calls the instance method of the same name, which raises the
    ''' routed event. The cast holds because these properties are registered on DashBoardControl
    ''' only.
    ''' </summary>
    Private Shared Sub OnShowOnlyWorkingDaysChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, DashBoardControl).OnShowOnlyWorkingDaysChanged()
        End If
    End Sub
    ''' <summary>
    ''' Bubble routing lets a handler on any ancestor hear the change. Handlers use the plain
    ''' RoutedEventHandler signature, so the new value must be read from the control itself.
    ''' </summary>
    Public Shared ReadOnly ShowOnlyWorkingDaysChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("ShowOnlyWorkingDaysChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    ''' <summary>
    ''' No rebuild follows this change, because nothing in code-behind depends on the value.
    ''' </summary>
    Private Shared Sub OnGroupDaysInWeeksChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, DashBoardControl).OnGroupDaysInWeeksChanged()
        End If
    End Sub

    Public Shared ReadOnly GroupDaysInWeeksChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("GroupDaysInWeeksChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    ''' <summary>
    ''' Subdivision changes are only announced; code-behind draws no subdivisions.
    ''' </summary>
    Private Shared Sub OnHourSubdivisionChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, DashBoardControl).OnHourSubdivisionChanged()
        End If
    End Sub

    Public Shared ReadOnly HourSubdivisionChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("HourSubdivisionChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    Private Shared Sub OnDaySubdivisionChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, DashBoardControl).OnDaySubdivisionChanged()
        End If
    End Sub

    Public Shared ReadOnly DaySubdivisionChangedEvent As RoutedEvent =
    EventManager.RegisterRoutedEvent("DaySubdivisionChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    ''' <summary>
    ''' No property stands behind this event. It is raised from the two visualizers' double-click
    ''' handlers, not from a property callback.
    ''' </summary>
    Public Shared ReadOnly EventMouseDoubleClickEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("EventMouseDoubleClick", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    ''' <summary>
    ''' Unlike the plain callbacks, this one also moves the collection watch from the old source to
    ''' the new one.
    ''' </summary>
    Private Shared Sub OnItemsSourceChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If Not Object.Equals(e.OldValue, e.NewValue) Then
            Dim oControl = CType(source, DashBoardControl)
            ' Detaching from the old collection first means later changes to it can no longer
            ' regroup this control. The weak event manager also keeps a discarded collection from
            ' holding the control alive.
            oControl.RemoveItemsSourceCollectionChangedHandler(e.OldValue)
            ' Regroups and raises ItemsSourceChanged before the new collection is watched. Changes
            ' that ItemsSourceChanged handlers make to the new collection therefore do not
            ' regroup.
            oControl.OnItemsSourceChanged()
            ' Reads the property, which by now already holds the new value.
            oControl.AddItemsSourceCollectionChangedHandler()
        End If

    End Sub

    Public Shared ReadOnly ItemsSourceChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("ItemsSourceChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))


    ''' <summary>
    ''' Uses the same remove, rebuild, add order as OnItemsSourceChanged, but here the rebuild makes
    ''' new lines and then regroups the events.
    ''' </summary>
    Private Shared Sub OnGroupsSourceChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If Not Object.Equals(e.OldValue, e.NewValue) Then
            Dim oControl = CType(source, DashBoardControl)
            oControl.RemoveGroupsSourceCollectionChangedHandler(e.OldValue)
            oControl.OnGroupsSourceChanged()
            oControl.AddGroupsSourceCollectionChangedHandler()
        End If

    End Sub

    ''' <summary>
    ''' Changing this flag adds or drops the ungrouped line, so the instance method rebuilds all
    ''' lines before regrouping.
    ''' </summary>
    Private Shared Sub OnShowUngroupedEventsChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, DashBoardControl).OnShowUngroupedEventsChanged()
        End If
    End Sub

    Public Shared ReadOnly ShowUngroupedEventsChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("ShowUngroupedEventsChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    ''' <summary>
    ''' The instance method switches which visualizer is visible before it raises
    ''' UseDayTimeUnitChanged.
    ''' </summary>
    Private Shared Sub OnUseDayTimeUnitChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, DashBoardControl).OnUseDayTimeUnitChanged()
        End If
    End Sub

    Public Shared ReadOnly UseDayTimeUnitChangedEvent As RoutedEvent = EventManager.
                RegisterRoutedEvent("UseDayTimeUnitChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))


    Private Shared Sub OnCellContextMenuChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, DashBoardControl).OnCellContextMenuChanged()
        End If
    End Sub

    Public Shared ReadOnly CellContextMenuChangedEvent As RoutedEvent = EventManager.
   RegisterRoutedEvent("CellContextMenuChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    ''' <summary>
    ''' Single-line form of the same equality filter. The visualized range is announced here but not
    ''' applied in code-behind.
    ''' </summary>
    Private Shared Sub OnStartTimeVisualizedChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnStartTimeVisualizedChanged()
    End Sub

    Public Shared ReadOnly StartTimeVisualizedChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("StartTimeVisualizedChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    Private Shared Sub OnEndTimeVisualizedChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnEndTimeVisualizedChanged()
    End Sub

    Public Shared ReadOnly EndTimeVisualizedChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("EndTimeVisualizedChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    Private Shared Sub OnDailyStartTimeShownChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnDailyStartTimeShownChanged()
    End Sub

    Public Shared ReadOnly DailyStartTimeShownChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("DailyStartTimeShownChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    Private Shared Sub OnDailyEndTimeShownChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnDailyEndTimeShownChanged()
    End Sub

    Public Shared ReadOnly DailyEndTimeShownChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("DailyEndTimeShownChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    ''' <summary>
    ''' Storing the same event again is filtered out here, so OnSelectedEventChanged and its
    ''' clearing of the other selections do not run.
    ''' </summary>
    Private Shared Sub OnSelectedEventChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnSelectedEventChanged()
    End Sub

    Public Shared ReadOnly SelectedEventChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("SelectedEventChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    ''' <summary>
    ''' Because of this filter, setting SelectedTime to Nothing while it already holds
    ''' DateTime.MinValue raises nothing.
    ''' </summary>
    Private Shared Sub OnSelectedTimeChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnSelectedTimeChanged()
    End Sub

    Public Shared ReadOnly SelectedTimeChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("SelectedTimeChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    ''' <summary>
    ''' Reselecting the same group raises nothing and leaves SelectedEvent untouched.
    ''' </summary>
    Private Shared Sub OnSelectedGroupChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnSelectedGroupChanged()
    End Sub

    Public Shared ReadOnly SelectedGroupChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("SelectedGroupChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))


    Private Shared Sub OnColumnWidthChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnColumnWidthChanged()
    End Sub

    Public Shared ReadOnly ColumnWidthChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("ColumnWidthChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    Private Shared Sub OnMinRowHeightChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnMinRowHeightChanged()
    End Sub

    Public Shared ReadOnly MinRowHeightChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("MinRowHeightChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    Private Shared Sub OnWeekStartsAtChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnWeekStartsAtChanged()
    End Sub

    Public Shared ReadOnly WeekStartsAtChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("WeekStartsAtChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    Private Shared Sub OnCurrentDayColumnColorChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnCurrentDayColumnColorChanged()
    End Sub

    Public Shared ReadOnly CurrentDayColumnColorChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("CurrentDayColumnColorChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    ''' <summary>
    ''' Object.Equals uses whatever equality Tools.FontInfo defines, so whether an equal but
    ''' distinct FontInfo raises an event depends on that type.
    ''' </summary>
    Private Shared Sub OnFontInfoChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnFontInfoChanged()
    End Sub

    Public Shared ReadOnly FontInfoChangedEvent As RoutedEvent = EventManager.
        RegisterRoutedEvent("FontInfoChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    Private Shared Sub OnWeekendDayColumnColorChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then CType(source, DashBoardControl).OnWeekendDayColumnColorChanged()
    End Sub

    Public Shared ReadOnly WeekendDayColumnColorChangedEvent As RoutedEvent = EventManager.
              RegisterRoutedEvent("WeekendDayColumnColorChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))

    ''' <summary>
    ''' Registered after the other events. The order does not matter, because it is only raised at
    ''' run time, long after shared initialization has finished.
    ''' </summary>
    Public Shared ReadOnly GroupsSourceChangedEvent As RoutedEvent = EventManager.
  RegisterRoutedEvent("GroupsSourceChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DashBoardControl))


#End Region

#Region "Properties"

    ''' <summary>
    ''' Exposes the shared default, so a caller can restore it with FontInfo =
    ''' DashBoardControl.DefaultFontInfo.
    ''' </summary>
    Public Shared ReadOnly Property DefaultFontInfo As Tools.FontInfo
        Get
            Return _DefaultFontInfo
        End Get
    End Property


    Public Property HourSubdivision As HourSubdivision
        Get
            Return CType(GetValue(HourSubdivisionProperty), HourSubdivision)
        End Get
        Set(value As HourSubdivision)
            SetValue(HourSubdivisionProperty, value)
        End Set
    End Property

    Public Property DaySubdivision As DaySubdivision
        Get
            Return CType(GetValue(DaySubdivisionProperty), DaySubdivision)
        End Get
        Set(value As DaySubdivision)
            SetValue(DaySubdivisionProperty, value)
        End Set
    End Property

    Public Property SelectedEvent As ISchedulableEvent
        Get
            Return CType(GetValue(SelectedEventProperty), ISchedulableEvent)
        End Get
        Set(ByVal Value As ISchedulableEvent)
            SetValue(SelectedEventProperty, Value)
        End Set
    End Property

    Public Property SelectedTime As DateTime
        Get
            ' The implicit narrowing from Object compiles only with Option Strict Off.
            ' StartTimeVisualized and EndTimeVisualized rely on it in the same way.
            Return GetValue(SelectedTimeProperty)
        End Get
        Set(ByVal Value As DateTime)
            SetValue(SelectedTimeProperty, Value)
        End Set
    End Property

    Public Property SelectedGroup As ISchedulableGroup
        Get
            Return CType(GetValue(SelectedGroupProperty), ISchedulableGroup)
        End Get
        Set(ByVal Value As ISchedulableGroup)
            SetValue(SelectedGroupProperty, Value)
        End Set
    End Property

    Public Property GroupsSource As IEnumerable
        Get
            Return CType(GetValue(GroupsSourceProperty), IEnumerable)
        End Get
        Set(ByVal Value As IEnumerable)
            SetValue(GroupsSourceProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Reads the current GroupsSource, so it must be called after the new value is stored, as the
    ''' callback does.
    ''' </summary>
    Private Sub AddGroupsSourceCollectionChangedHandler()
        If TypeOf GroupsSource Is Specialized.INotifyCollectionChanged Then
            ' Handlers are added only after the old source's handler has been removed, so a single
            ' source never gets the handler twice through the property callback.
            Specialized.CollectionChangedEventManager.AddHandler(CType(GroupsSource, Specialized.INotifyCollectionChanged), AddressOf OnGroupsSourceCollectionChanged)
        End If
    End Sub

    ''' <summary>
    ''' Takes the old value as an argument because, when the callback runs, GroupsSource already
    ''' returns the new one.
    ''' </summary>
    Private Sub RemoveGroupsSourceCollectionChangedHandler(oldValue As Object)
        If TypeOf oldValue Is Specialized.INotifyCollectionChanged Then
            Specialized.CollectionChangedEventManager.RemoveHandler(CType(oldValue, Specialized.INotifyCollectionChanged), AddressOf OnGroupsSourceCollectionChanged)
        End If
    End Sub

    ''' <summary>
    ''' Replace and Move are ignored. A group swapped in by index therefore leaves the old line
    ''' showing until the next Add, Remove, Reset or reassignment.
    ''' </summary>
    Private Sub OnGroupsSourceCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add,
                 Specialized.NotifyCollectionChangedAction.Remove,
                 Specialized.NotifyCollectionChangedAction.Reset
                ' Lines come first, then events, because GroupEvents looks up the lines that
                ' GenerateTimelines has just rebuilt.
                GenerateTimelines()
                GroupEvents()
        End Select
    End Sub

    Public Property StartTimeVisualized As DateTime
        Get
            Return GetValue(StartTimeVisualizedProperty)
        End Get
        Set(ByVal Value As DateTime)
            SetValue(StartTimeVisualizedProperty, Value)
        End Set
    End Property

    Public Property EndTimeVisualized As DateTime
        Get
            Return GetValue(EndTimeVisualizedProperty)
        End Get
        Set(ByVal Value As DateTime)
            SetValue(EndTimeVisualizedProperty, Value)
        End Set
    End Property


    Public Property DailyStartTimeShown As TimeSpan
        Get
            ' The Nothing check passes only if GetValue returns Nothing. In a TimeSpan function,
            ' Return Nothing yields TimeSpan.Zero, so that case reads as midnight.
            Dim value As Object = GetValue(DailyStartTimeShownProperty)
            If value Is Nothing Then
                Return Nothing
            End If
            Return DirectCast(value, TimeSpan)
        End Get
        Set(ByVal Value As TimeSpan)
            SetValue(DailyStartTimeShownProperty, Value)
        End Set
    End Property

    Public Property DailyEndTimeShown As TimeSpan
        Get
            Dim value As Object = GetValue(DailyEndTimeShownProperty)
            ' Uses the same guard as DailyStartTimeShown: a Nothing value reads as TimeSpan.Zero,
            ' not as the 23:00 default.
            If value Is Nothing Then
                Return Nothing
            End If
            Return DirectCast(value, TimeSpan)
        End Get
        Set(ByVal Value As TimeSpan)
            SetValue(DailyEndTimeShownProperty, Value)
        End Set
    End Property

    Public Property ItemsSource As IEnumerable
        Get
            Return CType(GetValue(ItemsSourceProperty), IEnumerable)
        End Get
        Set(ByVal Value As IEnumerable)
            SetValue(ItemsSourceProperty, Value)
        End Set
    End Property

    Public Property CellContextMenu As ContextMenu
        Get
            Return CType(GetValue(CellContextMenuProperty), ContextMenu)
        End Get
        Set(ByVal Value As ContextMenu)
            SetValue(CellContextMenuProperty, Value)
        End Set
    End Property


    Public Property ShowUngroupedEvents As Boolean
        Get
            Return CType(GetValue(ShowUngroupedEventsProperty), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            SetValue(ShowUngroupedEventsProperty, Value)
        End Set
    End Property

    Public Property GroupDaysInWeeks As Boolean
        Get
            Return CType(GetValue(GroupDaysInWeeksProperty), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            SetValue(GroupDaysInWeeksProperty, Value)
        End Set
    End Property

    Public Property ShowGroupHeaders As Boolean
        Get
            Return CType(GetValue(ShowGroupHeadersProperty), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            SetValue(ShowGroupHeadersProperty, Value)
        End Set
    End Property

    Public Property UseDayTimeUnit As Boolean
        Get
            Return CType(GetValue(UseDayTimeUnitProperty), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            SetValue(UseDayTimeUnitProperty, Value)
        End Set
    End Property

    Public Property ShowOnlyWorkingDays As Boolean
        Get
            Return CType(GetValue(ShowOnlyWorkingDaysProperty), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            SetValue(ShowOnlyWorkingDaysProperty, Value)
        End Set
    End Property


    Public Property ColumnWidth As Double
        Get
            Return CType(GetValue(ColumnWidthProperty), Double)
        End Get
        Set(ByVal Value As Double)
            SetValue(ColumnWidthProperty, Value)
        End Set
    End Property

    Public Property MinRowHeight As Double
        Get
            Return CType(GetValue(MinRowHeightProperty), Double)
        End Get
        Set(ByVal Value As Double)
            SetValue(MinRowHeightProperty, Value)
        End Set
    End Property


    Public Property WeekStartsAt As DayOfWeek
        Get
            Return CType(GetValue(WeekStartsAtProperty), DayOfWeek)
        End Get
        Set(ByVal Value As DayOfWeek)
            SetValue(WeekStartsAtProperty, Value)
        End Set
    End Property
    Public Property CurrentDayColumnColor As SolidColorBrush
        Get
            Return CType(GetValue(CurrentDayColumnColorProperty), SolidColorBrush)
        End Get
        Set(ByVal Value As SolidColorBrush)
            SetValue(CurrentDayColumnColorProperty, Value)
        End Set
    End Property

    Public Property WeekendDayColumnColor As SolidColorBrush
        Get
            Return CType(GetValue(WeekendDayColumnColorProperty), SolidColorBrush)
        End Get
        Set(ByVal Value As SolidColorBrush)
            SetValue(WeekendDayColumnColorProperty, Value)
        End Set
    End Property

    Public Property FontInfo As Tools.FontInfo
        Get
            Return CType(GetValue(FontInfoProperty), Tools.FontInfo)
        End Get
        Set(ByVal Value As Tools.FontInfo)
            SetValue(FontInfoProperty, Value)
        End Set
    End Property


    Public Property EventItemControlStyle As Style
        Get
            Return CType(GetValue(EventItemControlStyleProperty), Style)
        End Get
        Set(ByVal Value As Style)
            SetValue(EventItemControlStyleProperty, Value)
        End Set
    End Property

#End Region

#Region "Private Members"

    ''' <summary>
    ''' One collection serves the control's whole lifetime. It is cleared and refilled but never
    ''' replaced, so the ItemsControl and the visualizers keep referring to the same object across
    ''' rebuilds.
    ''' </summary>
    Dim timelines As ObjectModel.ObservableCollection(Of Timeline) = New ObjectModel.ObservableCollection(Of Timeline)
    ''' <summary>
    ''' Per-instance generator, used only for the ungrouped line's colour.
    ''' </summary>
    Dim numberGenerator As System.Random = New Random()

    ''' <summary>
    ''' Arrays and plain lists do not implement INotifyCollectionChanged. They are read once per
    ''' assignment, so changes to them appear only after ItemsSource is set again.
    ''' </summary>
    Private Sub AddItemsSourceCollectionChangedHandler()
        If TypeOf ItemsSource Is Specialized.INotifyCollectionChanged Then
            Specialized.CollectionChangedEventManager.AddHandler(CType(ItemsSource, Specialized.INotifyCollectionChanged),
                AddressOf OnItemsSourceCollectionChanged)
        End If
    End Sub

    ''' <summary>
    ''' Needs the old value passed in, since ItemsSource already returns the new one when the
    ''' callback calls this.
    ''' </summary>
    Private Sub RemoveItemsSourceCollectionChangedHandler(oldValue As Object)
        If TypeOf oldValue Is Specialized.INotifyCollectionChanged Then
            Specialized.CollectionChangedEventManager.RemoveHandler(CType(oldValue, Specialized.INotifyCollectionChanged),
                AddressOf OnItemsSourceCollectionChanged)
        End If
    End Sub

    ''' <summary>
    ''' Add, Remove and Reset regroup; Replace and Move do not. Group lines are not rebuilt here,
    ''' because they come from GroupsSource.
    ''' </summary>
    Private Sub OnItemsSourceCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)

        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add,
                 Specialized.NotifyCollectionChangedAction.Remove,
                 Specialized.NotifyCollectionChangedAction.Reset
                GroupEvents()
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds every line from GroupsSource: one per group in source order, then the ungrouped
    ''' line last when ShowUngroupedEvents is True. Each call creates new Timeline objects, so
    ''' nothing held by the previous ones survives.
    ''' </summary>
    Private Sub GenerateTimelines()
        ' Detaching first keeps the ItemsControl from reacting to each Clear and Add one at a
        ' time; the assignment at the end hands it the finished list.
        GroupsItemsControl.ItemsSource = Nothing
        timelines.Clear()

        If GroupsSource IsNot Nothing Then
            ' ToList enumerates the whole source right away. A non-ISchedulableGroup element makes
            ' Cast throw after the lines were cleared, leaving GroupsItemsControl without a
            ' source.
            Dim groups As ICollection(Of ISchedulableGroup) = CType(GroupsSource, IEnumerable).Cast(Of ISchedulableGroup).ToList
            For Each group As ISchedulableGroup In groups
                timelines.Add(New Timeline(group))
            Next group
        End If


        ' GroupEvents later treats the first line whose Group is Nothing as the one to fill with
        ' ungrouped events.
        If ShowUngroupedEvents Then
            ' A fresh random colour is drawn on every rebuild, so the ungrouped line changes
            ' colour whenever groups change or this flag is toggled.
            timelines.Add(New Timeline(New SolidColorBrush(RandomRGBColor)))
        End If
        GroupsItemsControl.ItemsSource = timelines
    End Sub

    ''' <summary>
    ''' Fills only the ungrouped line; group lines keep whatever events their Timeline holds. It
    ''' runs after GenerateTimelines whenever lines are rebuilt, and on its own when only
    ''' ItemsSource or its contents change.
    ''' </summary>
    Private Sub GroupEvents()

        ' Both visualizers lose their source here and get the same collection back at the end. The
        ' final assignments are therefore real changes of value, even though the object is
        ' unchanged.
        DailyPeriodTimelineVisualizerControl.TimelinesSource = Nothing
        WeeklyTimelinesVisualizer.TimelinesSource = Nothing
        ' When ShowUngroupedEvents is False no such line exists, and the whole fill below is
        ' skipped.
        Dim ungroupedTimeline As Timeline = timelines.Where(Function(t) t.Group Is Nothing).FirstOrDefault
        If ungroupedTimeline IsNot Nothing Then
            ' Events must be a Collection(Of ISchedulableEvent) or a subclass of it. Otherwise
            ' TryCast gives Nothing and Clear throws.
            Dim eventList = TryCast(ungroupedTimeline.Events, ObjectModel.Collection(Of ISchedulableEvent))
            ' Cleared even when ItemsSource is Nothing, so removing the items source empties the
            ' ungrouped line.
            eventList.Clear()
            If ItemsSource IsNot Nothing Then
                ' The items that no group line holds go to the ungrouped line; a group's
                ' events are shown on its own line. Cast throws if an item is not an
                ' ISchedulableEvent.
                Dim events As ICollection(Of ISchedulableEvent) = CType(ItemsSource, IEnumerable).Cast(Of ISchedulableEvent).Where(Function(ev) Not timelines.Any(Function(t) t.Group IsNot Nothing AndAlso t.Events.Contains(ev))).ToList
                ' Example: ItemsSource holds A, B and C, and one group line already holds B, so
                ' events is A and C, and both go onto the ungrouped line. If every item sits on a
                ' group line, the list stays empty. The test uses Contains, and hence each item's
                ' Equals, scanning every group line for every item.
                If events.Count <> 0 AndAlso ShowUngroupedEvents Then
                    For Each anEvent As ISchedulableEvent In events
                        eventList.Add(anEvent)
                    Next anEvent
                End If
            End If
        End If
        ' Reattached after filling, so the visualizers read the lines in their final state.
        DailyPeriodTimelineVisualizerControl.TimelinesSource = timelines
        WeeklyTimelinesVisualizer.TimelinesSource = timelines
    End Sub

    ''' <summary>
    ''' The upper bound of Next is exclusive, so each channel falls between 0 and 254. Alpha 255
    ''' keeps the colour opaque.
    ''' </summary>
    Private Function RandomRGBColor() As Color
        Return System.Windows.Media.Color.FromArgb(255, CByte(numberGenerator.Next(0, 255)), CByte(numberGenerator.Next(0, 255)), CByte(numberGenerator.Next(0, 255)))
    End Function

    ''' <summary>
    ''' Both visualizers end in the same routed event. The mouse arguments are dropped, so listeners
    ''' learn only that a double click happened, with this control as the source.
    ''' </summary>
    Private Sub DailyPeriodTimelineVisualizerControl_EventMouseDoubleClick(sender As Object, e As Input.MouseEventArgs) Handles DailyPeriodTimelineVisualizerControl.EventMouseDoubleClick
        OnEventMouseDoubleClick()
    End Sub

    Private Sub WeeklyTimelinesVisualizer_EventMouseDoubleClick(sender As Object, e As Input.MouseEventArgs) Handles WeeklyTimelinesVisualizer.EventMouseDoubleClick
        OnEventMouseDoubleClick()
    End Sub

    ''' <summary>
    ''' Offsets are read from timelinesScrollViewer rather than from e. A ScrollChanged bubbling up
    ''' from a scroll viewer nested inside it therefore still copies the outer viewer's offsets.
    ''' </summary>
    Private Sub timelinesScrollViewer_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles timelinesScrollViewer.ScrollChanged
        ' The header follows horizontally and the group column vertically, so both stay aligned
        ' with the scrolled timelines.
        headerScrollViewer.ScrollToHorizontalOffset(timelinesScrollViewer.HorizontalOffset)
        groupsScrollViewer.ScrollToVerticalOffset(timelinesScrollViewer.VerticalOffset)
    End Sub

#End Region

#Region "ShowOnlyWorkingDays"

    ''' <summary>
    ''' The square brackets make this a call to UIElement.RaiseEvent rather than VB's RaiseEvent
    ''' statement; every On...Changed method below works the same way.
    ''' </summary>
    Protected Sub OnShowOnlyWorkingDaysChanged()
        Dim args As New RoutedEventArgs(ShowOnlyWorkingDaysChangedEvent)
        [RaiseEvent](args)
    End Sub

    ''' <summary>
    ''' Custom Event maps VB AddHandler and RemoveHandler onto the routed event, so handlers added
    ''' in code and in markup land in the same routed handler list.
    ''' </summary>
    Public Custom Event ShowOnlyWorkingDaysChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(ShowOnlyWorkingDaysChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(ShowOnlyWorkingDaysChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' Runs for a VB RaiseEvent on this event. The sender argument is ignored and the
            ' arguments are raised as given.
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "GroupDaysInWeeks"

    Protected Sub OnGroupDaysInWeeksChanged()
        Dim args As New RoutedEventArgs(GroupDaysInWeeksChangedEvent)
        [RaiseEvent](args)
    End Sub

    Public Custom Event GroupDaysInWeeksChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(GroupDaysInWeeksChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(GroupDaysInWeeksChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "Timeline Subdivision"

    ''' <summary>
    ''' Only announces the change; the drawing of subdivisions is not done in code-behind.
    ''' </summary>
    Protected Sub OnHourSubdivisionChanged()
        Dim args As New RoutedEventArgs(HourSubdivisionChangedEvent)
        [RaiseEvent](args)
    End Sub

    Public Custom Event HourSubdivisionChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HourSubdivisionChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HourSubdivisionChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Protected Sub OnDaySubdivisionChanged()
        Dim args As New RoutedEventArgs(DaySubdivisionChangedEvent)
        [RaiseEvent](args)
    End Sub

    Public Custom Event DaySubdivisionChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(DaySubdivisionChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(DaySubdivisionChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "Event Mouse Double Click"

    ''' <summary>
    ''' New arguments are built for each raise, so a Handled flag set by one listener applies to
    ''' that double click only.
    ''' </summary>
    Protected Sub OnEventMouseDoubleClick()
        Dim args As New RoutedEventArgs(EventMouseDoubleClickEvent)
        [RaiseEvent](args)
    End Sub

    Public Custom Event EventMouseDoubleClick As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(EventMouseDoubleClickEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(EventMouseDoubleClickEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region " Items Source "

    ''' <summary>
    ''' Group lines do not depend on ItemsSource, so only the ungrouped line is refilled before
    ''' listeners hear of the change.
    ''' </summary>
    Protected Sub OnItemsSourceChanged()
        GroupEvents()
        Dim args As New RoutedEventArgs(ItemsSourceChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event ItemsSourceChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(ItemsSourceChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(ItemsSourceChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "Show Ungrouped Events"

    ''' <summary>
    ''' GenerateTimelines adds or drops the ungrouped line, and GroupEvents then fills it. Reversing
    ''' the two would fill a line that is about to be discarded.
    ''' </summary>
    Protected Sub OnShowUngroupedEventsChanged()
        GenerateTimelines()
        GroupEvents()
        Dim args As New RoutedEventArgs(ShowUngroupedEventsChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event ShowUngroupedEventsChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(ShowUngroupedEventsChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(ShowUngroupedEventsChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


#End Region

#Region "UseDayTimeUnit"

    ''' <summary>
    ''' Both visualizers collapse first, so exactly one ends up visible, whatever state they were in
    ''' before.
    ''' </summary>
    Protected Sub OnUseDayTimeUnitChanged()
        WeeklyTimelinesVisualizer.Visibility = Visibility.Collapsed
        DailyPeriodTimelineVisualizerControl.Visibility = Visibility.Collapsed
        ' True shows the weekly visualizer and False the daily one. For example, setting True from
        ' the default hides the daily view.
        If UseDayTimeUnit Then
            WeeklyTimelinesVisualizer.Visibility = Visibility.Visible
        Else
            DailyPeriodTimelineVisualizerControl.Visibility = Visibility.Visible
        End If

        Dim args As New RoutedEventArgs(UseDayTimeUnitChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event UseDayTimeUnitChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(UseDayTimeUnitChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(UseDayTimeUnitChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "Cell ContextMenu"

    ''' <summary>
    ''' Only announces the new menu.
    ''' </summary>
    Protected Sub OnCellContextMenuChanged()
        Dim args As New RoutedEventArgs(CellContextMenuChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event CellContextMenuChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(CellContextMenuChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(CellContextMenuChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "StartTimeVisualized"

    Protected Sub OnStartTimeVisualizedChanged()
        Dim args As New RoutedEventArgs(StartTimeVisualizedChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event StartTimeVisualizedChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(StartTimeVisualizedChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(StartTimeVisualizedChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "EndTimeVisualized"

    Protected Sub OnEndTimeVisualizedChanged()
        Dim args As New RoutedEventArgs(EndTimeVisualizedChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event EndTimeVisualizedChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(EndTimeVisualizedChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(EndTimeVisualizedChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "DailyStartTimeShown"

    ''' <summary>
    ''' No check ties the daily start to the daily end; any TimeSpan is stored and announced as
    ''' given.
    ''' </summary>
    Protected Sub OnDailyStartTimeShownChanged()
        Dim args As New RoutedEventArgs(DailyStartTimeShownChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event DailyStartTimeShownChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(DailyStartTimeShownChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(DailyStartTimeShownChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region
#Region "DailyEndTimeShown"

    Protected Sub OnDailyEndTimeShownChanged()
        Dim args As New RoutedEventArgs(DailyEndTimeShownChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event DailyEndTimeShownChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(DailyEndTimeShownChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(DailyEndTimeShownChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "SelectedEvent"

    ''' <summary>
    ''' Selecting an event clears the group and time selections; clearing the event (Nothing) leaves
    ''' them alone.
    ''' </summary>
    Protected Sub OnSelectedEventChanged()
        If (SelectedEvent IsNot Nothing) Then
            ' These assignments run their own callbacks first, so SelectedGroupChanged and
            ' SelectedTimeChanged fire, if the values changed, before SelectedEventChanged below.
            ' Both new values are empty, so neither callback clears SelectedEvent back and no loop
            ' starts.
            SelectedGroup = Nothing
            SelectedTime = Nothing
        End If

        Dim args As New RoutedEventArgs(SelectedEventChangedEvent)
        [RaiseEvent](args)
    End Sub

    Public Custom Event SelectedEventChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectedEventChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedEventChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


#End Region

#Region "SelectedTime"

    ''' <summary>
    ''' A real time clears the event selection but keeps SelectedGroup, so a group and a time can be
    ''' selected together.
    ''' </summary>
    Protected Sub OnSelectedTimeChanged()
        ' Comparing with Nothing means comparing with DateTime.MinValue, so a selection at exactly
        ' that instant counts as none.
        If (SelectedTime <> Nothing) Then
            ' Setting Nothing makes OnSelectedEventChanged run with no event, so it clears nothing
            ' back and raises SelectedEventChanged before SelectedTimeChanged.
            SelectedEvent = Nothing
        End If
        Dim args As New RoutedEventArgs(SelectedTimeChangedEvent)
        [RaiseEvent](args)
    End Sub

    Public Custom Event SelectedTimeChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectedTimeChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedTimeChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "SelectedGroup"

    ''' <summary>
    ''' Mirrors OnSelectedTimeChanged: a group clears the event but not the time.
    ''' </summary>
    Protected Sub OnSelectedGroupChanged()
        If (SelectedGroup IsNot Nothing) Then
            SelectedEvent = Nothing
        End If

        Dim args As New RoutedEventArgs(SelectedGroupChangedEvent)
        [RaiseEvent](args)
    End Sub

    Public Custom Event SelectedGroupChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectedGroupChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedGroupChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "ColumnWidth"

    Protected Sub OnColumnWidthChanged()
        Dim args As New RoutedEventArgs(ColumnWidthChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event ColumnWidthChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(ColumnWidthChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(ColumnWidthChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


#End Region

#Region "MinRowHeight"

    ''' <summary>
    ''' Announced only; the minimum row height is applied outside code-behind.
    ''' </summary>
    Protected Sub OnMinRowHeightChanged()
        Dim args As New RoutedEventArgs(MinRowHeightChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event MinRowHeightChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(MinRowHeightChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(MinRowHeightChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "WeekStartsAt"

    Protected Sub OnWeekStartsAtChanged()
        Dim args As New RoutedEventArgs(WeekStartsAtChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event WeekStartsAtChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(WeekStartsAtChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(WeekStartsAtChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


#End Region

#Region "CurrentDayColumnColor"

    Protected Sub OnCurrentDayColumnColorChanged()
        Dim args As New RoutedEventArgs(CurrentDayColumnColorChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event CurrentDayColumnColorChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(CurrentDayColumnColorChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(CurrentDayColumnColorChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region


#Region "FontInfo"

    ''' <summary>
    ''' Listeners learn that the font changed; code-behind does not apply it.
    ''' </summary>
    Protected Sub OnFontInfoChanged()
        Dim args As New RoutedEventArgs(FontInfoChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event FontInfoChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(FontInfoChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(FontInfoChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "WeekendDayColumnColor"

    Protected Sub OnWeekendDayColumnColorChanged()
        Dim args As New RoutedEventArgs(WeekendDayColumnColorChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event WeekendDayColumnColorChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(WeekendDayColumnColorChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(WeekendDayColumnColorChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


#End Region
#Region "GroupsSource"

    ''' <summary>
    ''' Lines are rebuilt and events regrouped before listeners are told, so handlers see the new
    ''' rows.
    ''' </summary>
    Protected Sub OnGroupsSourceChanged()
        GenerateTimelines()
        GroupEvents()
        Dim args As New RoutedEventArgs(GroupsSourceChangedEvent)
        [RaiseEvent](args)
    End Sub
    Public Custom Event GroupsSourceChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(GroupsSourceChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(GroupsSourceChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


#End Region

#Region "Construction"

    ''' <summary>
    ''' Property callbacks do not run for default values, so the constructor itself builds the first
    ''' lines.
    ''' </summary>
    Public Sub New()
        ' The theme holds the brushes and TextBlockBaseStyle that the markup takes as StaticResource.
        Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("pack://application:,,,/Ixtelix.Windows.Styles.Modern;component/Themes/ControlTemplatesAndStyles.xaml", UriKind.Absolute)})
        InitializeComponent()
        ' The key is looked up in this control's Resources, which include the theme merged just
        ' above, so this must follow that merge and InitializeComponent. The style is stored as a
        ' local value that any later assignment replaces.
        EventItemControlStyle = CType(Resources("DefaultEventItemControlStyle"), Style)
        ' With GroupsSource and ItemsSource still Nothing and ShowUngroupedEvents True, this
        ' yields one empty ungrouped line. No collection watch is added here; watching starts when
        ' a source is first assigned.
        GenerateTimelines()
        GroupEvents()
    End Sub

#End Region

End Class
