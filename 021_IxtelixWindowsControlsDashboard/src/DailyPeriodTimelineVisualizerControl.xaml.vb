' Implements a WPF control that places schedulable events on timeline rows against a grid of time
' headers, and exposes its settings and current selection as dependency properties. Each property
' with a change callback goes through a shared handler. That handler compares the old and new
' values and, on a real change, raises a matching bubbling routed event registered in the shared
' constructor. Mouse and drag handlers on event items and cells turn what the pointer reaches into
' SelectedEvent, or into SelectedTime plus SelectedGroup, and two-way bindings carry that
' selection outward. Replacing HeadersSource or TimelinesSource first pushes the current headers
' into every Timeline in TimelinesSource, and only then raises the routed event.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Ixtelix.Core
Imports Ixtelix.Windows.Tools


''' <summary>
''' Code-behind for a XAML-defined control; the parameterless constructor calls InitializeComponent
''' to build its content. The private mouse and drag handlers have no Handles clause, so they run
''' only where they are attached as handlers, for example from the markup that InitializeComponent
''' loads. Shared members are initialized in textual order, all before the body of Shared Sub New
''' runs.
''' </summary>
Friend Class DailyPeriodTimelineVisualizerControl

    ''' <summary>
    ''' The DefaultFontInfo used in case we don't have the resource declared in our RessourceDictionary
    ''' </summary>
    Public Shared ReadOnly Property DefaultFontInfo As FontInfo = New FontInfo(New FontFamily("Segoe UI"), 10)

    ''' <summary>
    ''' Event Dependency Property
    ''' </summary>
    Public Shared ReadOnly SelectedEventProperty As DependencyProperty = _
        DependencyProperty.Register("SelectedEvent", GetType(ISchedulableEvent), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(Nothing,
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                  New PropertyChangedCallback(AddressOf OnSelectedEventChanged)))

    ''' <summary>
    ''' Gets or sets the Event to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property SelectedEvent() As ISchedulableEvent
        Get
            ' Returns Nothing until something sets the property, because the registered default is
            ' Nothing. The registration uses BindsTwoWayByDefault, so a plain binding also
            ' receives the selections made by clicking or right-pressing an event item.
            Return CType(GetValue(SelectedEventProperty), ISchedulableEvent)
        End Get
        Set(ByVal value As ISchedulableEvent)
            ' SetValue goes through the property system, so the change callback runs at once; on a
            ' real change, SelectedEventChanged is raised before this setter returns.
            SetValue(SelectedEventProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' SelectedTime Dependency Property
    ''' </summary>
    Public Shared ReadOnly SelectedTimeProperty As DependencyProperty = _
        DependencyProperty.Register("SelectedTime", GetType(DateTime), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(DateTime.MinValue,
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                  New PropertyChangedCallback(AddressOf OnSelectedTimeChanged)))
    ''' <summary>
    ''' Gets or sets the SelectedTime to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property SelectedTime() As DateTime
        Get
            ' CDate unboxes the stored DateTime. Until a cell handler or a binding supplies a
            ' value, this returns DateTime.MinValue, the registered default. Like SelectedEvent,
            ' it binds two-way by default.
            Return CDate(GetValue(SelectedTimeProperty))
        End Get
        Set(ByVal value As DateTime)
            ' The cell handlers set this to the HeaderTime of the cell's Header; assigning an
            ' equal DateTime raises no SelectedTimeChanged, because of the Equals guard in the
            ' shared callback.
            SetValue(SelectedTimeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' SelectedGroup Dependency Property
    ''' </summary>
    Public Shared ReadOnly SelectedGroupProperty As DependencyProperty = _
        DependencyProperty.Register("SelectedGroup", GetType(ISchedulableGroup), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(Nothing,
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                  New PropertyChangedCallback(AddressOf OnSelectedGroupChanged)))

    ''' <summary>
    ''' Gets or sets the SelectedGroup to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property SelectedGroup() As ISchedulableGroup
        Get
            ' Holds the Group of the Timeline row whose cell was last released on, right-pressed
            ' or reached by a drag event. The default is Nothing and it binds two-way by default.
            Return CType(GetValue(SelectedGroupProperty), ISchedulableGroup)
        End Get
        Set(ByVal value As ISchedulableGroup)
            ' The cell handlers assign this after SelectedTime, so SelectedTimeChanged listeners
            ' still read the previous group at that moment.
            SetValue(SelectedGroupProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' HeadersSource Dependency Property
    ''' </summary>
    Public Shared ReadOnly HeadersSourceProperty As DependencyProperty = _
        DependencyProperty.Register("HeadersSource", GetType(IEnumerable), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(Nothing,
                                                                  FrameworkPropertyMetadataOptions.None,
                                                                  New PropertyChangedCallback(AddressOf OnHeadersSourceChanged)))

    ''' <summary>
    ''' Gets or sets the HeadersSource to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property HeadersSource() As IEnumerable
        Get
            ' An untyped sequence. The control itself only passes it whole to each
            ' Timeline.SetHeaders, while the cell handlers expect each cell's DataContext to be a
            ' Header. This class never writes the property, so its binding is one-way by default.
            Return CType(GetValue(HeadersSourceProperty), IEnumerable)
        End Get
        Set(ByVal value As IEnumerable)
            ' Only replacing the value triggers SetTimelineHeaders. Adding to or removing from the
            ' same collection does not, because the shown code subscribes to no collection change
            ' notifications.
            SetValue(HeadersSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' TimelinesSource Dependency Property
    ''' </summary>
    Public Shared ReadOnly TimelinesSourceProperty As DependencyProperty = _
        DependencyProperty.Register("TimelinesSource", GetType(IEnumerable), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(Nothing,
                                                                  FrameworkPropertyMetadataOptions.None,
                                                                  New PropertyChangedCallback(AddressOf OnTimelinesSourceChanged)))

    ''' <summary>
    ''' Gets or sets the TimelinesSource to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property TimelinesSource() As IEnumerable
        Get
            ' Items that are not Timeline objects are tolerated: SetTimelineHeaders filters them
            ' out with OfType, and the cell handlers ignore rows whose DataContext is not a
            ' Timeline.
            Return CType(GetValue(TimelinesSourceProperty), IEnumerable)
        End Get
        Set(ByVal value As IEnumerable)
            ' Assigning a new sequence sends the current HeadersSource to each Timeline in it, so
            ' new rows get headers without HeadersSource having to change.
            SetValue(TimelinesSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' StartTimeVisualized Dependency Property
    ''' </summary>
    Public Shared ReadOnly StartTimeVisualizedProperty As DependencyProperty = _
        DependencyProperty.Register("StartTimeVisualized", GetType(DateTime), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(DateTime.Today,
                                                                  FrameworkPropertyMetadataOptions.None,
                                                                  New PropertyChangedCallback(AddressOf OnStartTimeVisualizedChanged)))

    ''' <summary>
    ''' Gets or sets the StartTimeVisualized to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property StartTimeVisualized() As DateTime
        Get
            ' The default, DateTime.Today, is evaluated once, when the shared metadata is built
            ' during type initialization. Every instance that never sets this shares that date.
            ' For example, if the type loads at 23:59, the default stays that earlier day even
            ' after midnight.
            Return CDate(GetValue(StartTimeVisualizedProperty))
        End Get
        Set(ByVal value As DateTime)
            ' A change here only raises StartTimeVisualizedChanged; this class rebuilds no headers
            ' from it, so regenerating HeadersSource for a new range happens outside this class.
            SetValue(StartTimeVisualizedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' EndTimeVisualized Dependency Property
    ''' </summary>
    Public Shared ReadOnly EndTimeVisualizedProperty As DependencyProperty = _
        DependencyProperty.Register("EndTimeVisualized", GetType(DateTime), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(DateTime.Today,
                                                                  FrameworkPropertyMetadataOptions.None,
                                                                  New PropertyChangedCallback(AddressOf OnEndTimeVisualizedChanged)))

    ''' <summary>
    ''' Gets or sets the EndTimeVisualized to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property EndTimeVisualized() As DateTime
        Get
            ' Uses the same one-time DateTime.Today default as StartTimeVisualized, so by default
            ' both ends are the same midnight and the visualized span has zero length until one of
            ' them is set.
            Return CDate(GetValue(EndTimeVisualizedProperty))
        End Get
        Set(ByVal value As DateTime)
            ' Like the start, a change only raises EndTimeVisualizedChanged; when a caller sets
            ' both, the order of the assignments decides which event fires first.
            SetValue(EndTimeVisualizedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' DailyStartTimeShown Dependency Property
    ''' </summary>
    Public Shared ReadOnly DailyStartTimeShownProperty As DependencyProperty = _
        DependencyProperty.Register("DailyStartTimeShown", GetType(TimeSpan), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(TimeSpan.Zero,
                                                                  FrameworkPropertyMetadataOptions.None,
                                                                  New PropertyChangedCallback(AddressOf OnDailyStartTimeShownChanged)))

    ''' <summary>
    ''' Gets or sets the DailyStartTimeShown to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property DailyStartTimeShown() As TimeSpan
        Get
            ' GetValue returns the boxed TimeSpan. The Nothing check falls back to a zero span,
            ' 00:00, which equals the registered default TimeSpan.Zero.
            Dim r = GetValue(DailyStartTimeShownProperty)
            If (r Is Nothing) Then Return New TimeSpan()
            ' CType unboxes the value. The property is registered as TimeSpan, and SetValue
            ' rejects values of another type, so only a TimeSpan can reach this point.
            Return CType(r, TimeSpan)
        End Get
        Set(ByVal value As TimeSpan)
            ' Together with DailyEndTimeShown, this bounds the part of each day on show. The class
            ' raises DailyStartTimeShownChanged on a change but never compares this value with the
            ' end time.
            SetValue(DailyStartTimeShownProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' DailyEndTimeShown Dependency Property
    ''' </summary>
    Public Shared ReadOnly DailyEndTimeShownProperty As DependencyProperty = _
        DependencyProperty.Register("DailyEndTimeShown", GetType(TimeSpan), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(TimeSpan.Zero.Add(New TimeSpan(23, 0, 0)),
                                                                  FrameworkPropertyMetadataOptions.None,
                                                                  New PropertyChangedCallback(AddressOf OnDailyEndTimeShownChanged)))

    ''' <summary>
    ''' Gets or sets the DailyEndTimeShown to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property DailyEndTimeShown() As TimeSpan
        Get
            ' The registered default is TimeSpan.Zero plus 23 hours, that is 23:00:00. With the
            ' start default of 00:00, the default daily window therefore spans 23 hours, which is
            ' 23 units at the default one-hour TimeUnit.
            Dim r = GetValue(DailyEndTimeShownProperty)
            ' This fallback gives a zero span, 00:00, not the 23:00 registered default.
            If (r Is Nothing) Then Return New TimeSpan()
            Return CType(r, TimeSpan)
        End Get
        Set(ByVal value As TimeSpan)
            ' Raises DailyEndTimeShownChanged on a real change; setting 23:00 again when 23:00 is
            ' already stored raises nothing.
            SetValue(DailyEndTimeShownProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' MinRowHeight Dependency Property
    ''' </summary>
    Public Shared ReadOnly MinRowHeightProperty As DependencyProperty = _
        DependencyProperty.Register("MinRowHeight", GetType(Double), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(50.0,
                                                                  FrameworkPropertyMetadataOptions.None,
                                                                  New PropertyChangedCallback(AddressOf OnMinRowHeightChanged)))

    ''' <summary>
    ''' Gets or sets the MinRowHeight to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property MinRowHeight() As Double
        Get
            ' The default literal 50.0 is a Double to match the registered type, because WPF
            ' checks default values against the property type at registration; an Integer 50 would
            ' be rejected.
            Return CType(GetValue(MinRowHeightProperty), Double)
        End Get
        Set(ByVal value As Double)
            ' A change only raises MinRowHeightChanged; this class performs no sizing with the
            ' value itself.
            SetValue(MinRowHeightProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' ColumnWidth Dependency Property
    ''' </summary>
    Public Shared ReadOnly ColumnWidthProperty As DependencyProperty = _
        DependencyProperty.Register("ColumnWidth", GetType(Double), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(115.0,
                                                                  FrameworkPropertyMetadataOptions.None,
                                                                  New PropertyChangedCallback(AddressOf OnColumnWidthChanged)))

    ''' <summary>
    ''' Gets or sets the ColumnWidth to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property ColumnWidth() As Double
        Get
            ' Returns the registered default 115.0 until set. Like MinRowHeight, the default must
            ' stay a Double literal. This class reads the value nowhere else, so a change only
            ' surfaces as ColumnWidthChanged.
            Return CType(GetValue(ColumnWidthProperty), Double)
        End Get
        Set(ByVal value As Double)
            ' Goes through the property system, so the exact-Double guard in OnColumnWidthChanged
            ' decides whether an event fires.
            SetValue(ColumnWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' CellContextMenu Dependency Property
    ''' </summary>
    Public Shared ReadOnly CellContextMenuProperty As DependencyProperty = _
        DependencyProperty.Register("CellContextMenu", GetType(ContextMenu), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(Nothing,
                                                                  FrameworkPropertyMetadataOptions.None,
                                                                  New PropertyChangedCallback(AddressOf OnCellContextMenuChanged)))

    ''' <summary>
    ''' Gets or sets the CellContextMenu to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property CellContextMenu() As ContextMenu
        Get
            ' Holds a ContextMenu instance, Nothing by default. Cell_PreviewMouseRightButtonDown
            ' records the time and group during the preview phase of a right press, so anything
            ' that reads SelectedTime and SelectedGroup later in that click sees the pressed cell.
            Return CType(GetValue(CellContextMenuProperty), ContextMenu)
        End Get
        Set(ByVal value As ContextMenu)
            ' Assigning a different menu object raises CellContextMenuChanged; reassigning the
            ' same instance does not.
            SetValue(CellContextMenuProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' TimeUnit Dependency Property
    ''' </summary>
    Public Shared ReadOnly TimeUnitProperty As DependencyProperty = _
        DependencyProperty.Register("TimeUnit", GetType(TimeSpan), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(New TimeSpan(1, 0, 0),
                                                                  FrameworkPropertyMetadataOptions.None,
                                                                  New PropertyChangedCallback(AddressOf OnTimeUnitChanged)))

    ''' <summary>
    ''' Gets or sets the TimeUnit to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property TimeUnit() As TimeSpan
        Get
            ' The default is one hour, New TimeSpan(1, 0, 0). The Nothing fallback returns a zero
            ' span rather than that default.
            Dim r = GetValue(TimeUnitProperty)
            If (r Is Nothing) Then Return New TimeSpan()
            Return CType(r, TimeSpan)
        End Get
        Set(ByVal value As TimeSpan)
            ' On a real change, TimeUnitChanged is raised; this class recalculates nothing from
            ' the new unit.
            SetValue(TimeUnitProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' FontInfo Dependency Property
    ''' </summary>
    Public Shared ReadOnly FontInfoProperty As DependencyProperty = _
        DependencyProperty.Register("FontInfo", GetType(FontInfo), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(DefaultFontInfo, FrameworkPropertyMetadataOptions.None, _
                                                                  New PropertyChangedCallback(AddressOf OnFontInfoChanged)))

    ''' <summary>
    ''' Gets or sets the FontInfo to which the DailyPeriodTimelineVisualizerControl is bound. This is a Dependency Property.
    ''' </summary>
    Public Property FontInfo() As FontInfo
        Get
            ' The default is the shared DefaultFontInfo instance, so every control that has not
            ' set FontInfo returns that same object. DefaultFontInfo is declared above
            ' FontInfoProperty so that it is already initialized when the metadata reads it.
            Return CType(GetValue(FontInfoProperty), FontInfo)
        End Get
        Set(ByVal value As FontInfo)
            ' Replacing the value with a different FontInfo raises FontInfoChanged, as decided by
            ' the guard in the shared callback.
            SetValue(FontInfoProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' EventItemControlStyle Dependency Property
    ''' </summary>
    Public Shared ReadOnly EventItemControlStyleProperty As DependencyProperty = _
        DependencyProperty.Register("EventItemControlStyle", GetType(Style), GetType(DailyPeriodTimelineVisualizerControl), _
                                    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))

    ''' <summary>
    ''' Gets or sets the EventItemControlStyle. This is a Dependency Property.
    ''' </summary>
    Public Property EventItemControlStyle() As Style
        Get
            ' This is the only property here registered without a change callback, so changing it
            ' raises no routed event.
            Return CType(GetValue(EventItemControlStyleProperty), Style)
        End Get
        Set(ByVal value As Style)
            SetValue(EventItemControlStyleProperty, value)
        End Set
    End Property

#Region "SelectedEvent Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the SelectedEvent Dependency Property.
    ''' </summary>
    Private Shared Sub OnSelectedEventChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' The shared Object.Equals handles Nothing on either side and compares boxed values by
        ' value, so a change from Nothing to Nothing, or reassigning an equal event, raises
        ' nothing. For event objects, equality is whatever Equals their type defines.
        If Not Equals(e.OldValue, e.NewValue) Then
            ' The callback is attached only to metadata registered for this type, so source is
            ' this control or a type derived from it. The parameterless instance overload of the
            ' same name then raises SelectedEventChanged.
            CType(source, DailyPeriodTimelineVisualizerControl).OnSelectedEventChanged()
        End If
    End Sub

#End Region

#Region "SelectedTime Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the SelectedTime Dependency Property.
    ''' </summary>
    Private Shared Sub OnSelectedTimeChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' DateTime equality compares ticks, so choosing a cell whose HeaderTime equals the current
        ' SelectedTime raises no SelectedTimeChanged.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).OnSelectedTimeChanged()
        End If
    End Sub

#End Region

#Region "SelectedGroup Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the SelectedGroup Dependency Property.
    ''' </summary>
    Private Shared Sub OnSelectedGroupChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Equality is whatever Equals the group object defines; under reference equality, a
        ' different object representing the same group still counts as a change.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).OnSelectedGroupChanged()
        End If
    End Sub

#End Region

#Region "HeadersSource Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the HeadersSource Dependency Property.
    ''' </summary>
    Private Shared Sub OnHeadersSourceChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' The timelines are refreshed first, so handlers of HeadersSourceChanged already see rows
        ' built from the new headers.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).SetTimelineHeaders()
            ' Raised after the refresh even when TimelinesSource is Nothing, in which case
            ' SetTimelineHeaders returns at once.
            CType(source, DailyPeriodTimelineVisualizerControl).OnHeadersSourceChanged()
        End If
    End Sub

#End Region

#Region "TimelinesSource Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the TimelinesSource Dependency Property.
    ''' </summary>
    Private Shared Sub OnTimelinesSourceChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Same order as for headers: the new rows receive the current HeadersSource before
        ' TimelinesSourceChanged is raised. Rows of the previous source receive no call.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).SetTimelineHeaders()
            CType(source, DailyPeriodTimelineVisualizerControl).OnTimelinesSourceChanged()
        End If
    End Sub

    ''' <summary>
    ''' Hands each timeline its cells for the current headers, so a header rebuild or a
    ''' regrouping redraws the rows.
    ''' </summary>
    Private Sub SetTimelineHeaders()
        ' With no TimelinesSource there are no rows to update, so the method returns without
        ' touching HeadersSource.
        If TimelinesSource Is Nothing Then Return
        ' OfType skips entries that are not Timeline objects, so a source holding three Timelines
        ' and one other object makes three SetHeaders calls. The source is enumerated afresh on
        ' each call, which re-runs it if it is a deferred query.
        For Each aTimeline As Timeline In TimelinesSource.OfType(Of Timeline)()
            ' Every row receives the same HeadersSource reference, and a Nothing HeadersSource is
            ' passed through unchanged.
            aTimeline.SetHeaders(HeadersSource)
        Next
    End Sub

#End Region

#Region "StartTimeVisualized Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the StartTimeVisualized Dependency Property.
    ''' </summary>
    Private Shared Sub OnStartTimeVisualizedChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Uses the same DateTime tick comparison as SelectedTime; setting the start to the instant
        ' it already holds raises no StartTimeVisualizedChanged.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).OnStartTimeVisualizedChanged()
        End If
    End Sub

#End Region

#Region "EndTimeVisualized Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the EndTimeVisualized Dependency Property.
    ''' </summary>
    Private Shared Sub OnEndTimeVisualizedChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Same guard for the end of the range; it fires independently of the start, so a range
        ' change that moves both ends raises two events.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).OnEndTimeVisualizedChanged()
        End If
    End Sub

#End Region

#Region "DailyStartTimeShown Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the DailyStartTimeShown Dependency Property.
    ''' </summary>
    Private Shared Sub OnDailyStartTimeShownChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' TimeSpan equality compares ticks, so replacing 8 hours with 480 minutes counts as no
        ' change and raises nothing.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).OnDailyStartTimeShownChanged()
        End If
    End Sub

#End Region

#Region "DailyEndTimeShown Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the DailyEndTimeShown Dependency Property.
    ''' </summary>
    Private Shared Sub OnDailyEndTimeShownChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Moving the end from 23:00 to 22:00 raises DailyEndTimeShownChanged once; setting 23:00
        ' again raises nothing.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).OnDailyEndTimeShownChanged()
        End If
    End Sub

#End Region

#Region "FontInfo Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the FontInfo Dependency Property.
    ''' </summary>
    Private Shared Sub OnFontInfoChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' FontInfo values are compared through their own Equals; assigning the DefaultFontInfo
        ' instance while it is already in effect raises nothing.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).OnFontInfoChanged()
        End If
    End Sub

#End Region

#Region "TimeUnit Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the TimeUnit Dependency Property.
    ''' </summary>
    Private Shared Sub OnTimeUnitChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Switching from one hour to 30 minutes raises TimeUnitChanged once; equal spans raise
        ' nothing.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).OnTimeUnitChanged()
        End If
    End Sub

#End Region

#Region "CellContextMenu Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the CellContextMenu Dependency Property.
    ''' </summary>
    Private Shared Sub OnCellContextMenuChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' ContextMenu is a DependencyObject, whose Equals is reference equality, so only assigning
        ' a different menu object counts as a change.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).OnCellContextMenuChanged()
        End If
    End Sub

#End Region

#Region "ColumnWidth Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the ColumnWidth Dependency Property.
    ''' </summary>
    Private Shared Sub OnColumnWidthChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Double comparison is exact: 115.0 to 115.0000001 counts as a change. Double.Equals
        ' treats NaN as equal to NaN, so setting NaN twice raises the event only once.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).OnColumnWidthChanged()
        End If
    End Sub

#End Region

#Region "MinRowHeight Dependency Property Changed Event Handler"

    ''' <summary>
    ''' Handles changes to the MinRowHeight Dependency Property.
    ''' </summary>
    Private Shared Sub OnMinRowHeightChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Applies the same exact Double comparison as ColumnWidth, including the NaN case.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, DailyPeriodTimelineVisualizerControl).OnMinRowHeightChanged()
        End If
    End Sub

#End Region

#Region "EventMouseDoubleClick Event"

    ''' <summary>
    ''' EventMouseDoubleClick Event
    ''' </summary>
    Public Event EventMouseDoubleClick As MouseEventHandler

    ''' <summary>
    ''' Re-raises a double click on an event item as this control's EventMouseDoubleClick. The
    ''' control, not the item, is the sender, and the original MouseButtonEventArgs is passed on; it
    ''' fits MouseEventHandler because it derives from MouseEventArgs. The item stays reachable
    ''' through e.Source or e.OriginalSource.
    ''' </summary>
    Private Sub EventItemControl_MouseDoubleClick(ByVal sender As Object,
                                                  ByVal e As MouseButtonEventArgs)
        ' The RaiseEvent statement is wrapped in a lambda handed to
        ' RaiseEventHelper.SafeRaiseEvent, so how handler exceptions are dealt with is decided
        ' inside that helper.
        RaiseEventHelper.SafeRaiseEvent(
            Sub() RaiseEvent EventMouseDoubleClick(Me, e))
    End Sub

    ''' <summary>
    ''' Selects the event item under a left-button release.
    ''' </summary>
    Private Sub EventItemControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' ChangedButton names the button that caused this event, which limits the handler to left
        ' releases even if it is attached to a more general button event.
        If (e.ChangedButton <> MouseButton.Left) Then Return
        Dim frameworkElement As FrameworkElement
        ' TryCast rather than CType, so a sender that is not a FrameworkElement is ignored instead
        ' of throwing.
        frameworkElement = TryCast(sender, FrameworkElement)
        If (frameworkElement Is Nothing) Then Return
        ' The element's DataContext must be the ISchedulableEvent it displays; any other
        ' DataContext leaves the selection as it was.
        Dim eventsourceItem As ISchedulableEvent = TryCast(frameworkElement.DataContext, ISchedulableEvent)
        If (eventsourceItem Is Nothing) Then Return
        ' The assignment goes through the dependency property, so OnSelectedEventChanged fires and
        ' a two-way binding receives the event.
        SelectedEvent = eventsourceItem
    End Sub

#End Region

    ''' <summary>
    ''' Selects the event item during the tunneling preview of a right press, before the element's
    ''' own bubbling right-button handlers run. There is no button check because the preview event
    ''' concerns the right button only.
    ''' </summary>
    Private Sub EventItemControl_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim frameworkElement As FrameworkElement
        frameworkElement = TryCast(sender, FrameworkElement)
        If (frameworkElement Is Nothing) Then Return
        Dim eventsourceItem As ISchedulableEvent = TryCast(frameworkElement.DataContext, ISchedulableEvent)
        If (eventsourceItem Is Nothing) Then Return
        ' The event args are not marked handled, so the right press continues to the element's
        ' other handlers.
        SelectedEvent = eventsourceItem
    End Sub

    ''' <summary>
    ''' Maps a left release on a cell to a time and a group: the cell's DataContext supplies the
    ''' column's Header, and the DataContext of an enclosing ItemsControl supplies the row's
    ''' Timeline.
    ''' </summary>
    Private Sub Cell_MouseLeftButtonUp(sender As Object, e As MouseEventArgs)
        Dim frameworkElement As FrameworkElement
        frameworkElement = TryCast(sender, FrameworkElement)
        If (frameworkElement Is Nothing) Then Return
        Dim itemsControl As ItemsControl
        ' UIHelper.FindVisualParent supplies the ItemsControl above the cell; if it returns
        ' Nothing, the click is ignored.
        itemsControl = UIHelper.FindVisualParent(Of ItemsControl)(frameworkElement)
        If (itemsControl Is Nothing) Then Return
        Dim timeline As Timeline
        timeline = TryCast(itemsControl.DataContext, Timeline)
        ' The ItemsControl must be bound to a Timeline; a cell inside any other ItemsControl
        ' changes nothing.
        If (timeline Is Nothing) Then Return
        Dim header As Header
        header = TryCast(frameworkElement.DataContext, Header)
        ' All three lookups must succeed before either property changes, so a partial match never
        ' selects a time without a group.
        If (header Is Nothing) Then Return
        ' For example, releasing on a cell whose Header.HeaderTime is 09:00, in a row whose
        ' Timeline.Group is G, sets SelectedTime to 09:00 and raises SelectedTimeChanged. It then
        ' sets SelectedGroup to G and raises SelectedGroupChanged. If either property already held
        ' its value, that property's event is skipped.
        SelectedTime = header.HeaderTime
        SelectedGroup = timeline.Group
    End Sub

    ''' <summary>
    ''' Performs the same lookup as Cell_MouseLeftButtonUp but is driven by a drag event, so the
    ''' selection follows the cell the drag reaches. The DragEventArgs is not read, so drag effects
    ''' and data are left untouched.
    ''' </summary>
    Private Sub UpdateOnDrag(sender As Object, e As DragEventArgs)
        Dim frameworkElement As FrameworkElement
        frameworkElement = TryCast(sender, FrameworkElement)
        If (frameworkElement Is Nothing) Then Return
        Dim itemsControl As ItemsControl
        itemsControl = UIHelper.FindVisualParent(Of ItemsControl)(frameworkElement)
        If (itemsControl Is Nothing) Then Return
        Dim timeline As Timeline
        timeline = TryCast(itemsControl.DataContext, Timeline)
        If (timeline Is Nothing) Then Return
        Dim header As Header
        header = TryCast(frameworkElement.DataContext, Header)
        If (header Is Nothing) Then Return
        ' Each drag event over a new cell can raise both change events, while repeated drag events
        ' over the same cell raise none because of the Equals guards.
        SelectedTime = header.HeaderTime
        SelectedGroup = timeline.Group
    End Sub

    ''' <summary>
    ''' Sets SelectedEvent from the sender's DataContext on a plain mouse event with no button
    ''' check, so merely reaching an event item with the pointer can change the selection.
    ''' </summary>
    Private Sub UpdateSelectedEventOnEnter(sender As Object, e As MouseEventArgs)
        Dim frameworkElement As FrameworkElement
        frameworkElement = TryCast(sender, FrameworkElement)
        If (frameworkElement Is Nothing) Then Return
        Dim eventsourceItem As ISchedulableEvent = TryCast(frameworkElement.DataContext, ISchedulableEvent)
        If (eventsourceItem Is Nothing) Then Return
        SelectedEvent = eventsourceItem
    End Sub

    ''' <summary>
    ''' The right-press counterpart of Cell_MouseLeftButtonUp: time and group are set in the preview
    ''' phase, before the press reaches the cell's own handlers or anything that CellContextMenu
    ''' reacts to.
    ''' </summary>
    Private Sub Cell_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim frameworkElement As FrameworkElement
        frameworkElement = TryCast(sender, FrameworkElement)
        If (frameworkElement Is Nothing) Then Return
        Dim itemsControl As ItemsControl
        itemsControl = UIHelper.FindVisualParent(Of ItemsControl)(frameworkElement)
        If (itemsControl Is Nothing) Then Return
        Dim timeline As Timeline
        timeline = TryCast(itemsControl.DataContext, Timeline)
        If (timeline Is Nothing) Then Return
        Dim header As Header
        header = TryCast(frameworkElement.DataContext, Header)
        If (header Is Nothing) Then Return
        ' Same order as the left-click path, time first and then group, so listeners see
        ' SelectedTimeChanged before SelectedGroupChanged.
        SelectedTime = header.HeaderTime
        SelectedGroup = timeline.Group
    End Sub


    ''' <summary>
    ''' Called from the shared callback only after a real change. The args carry no old or new
    ''' value, and RaiseEvent sets Source to this control, so listeners read the new value from
    ''' SelectedEvent.
    ''' </summary>
    Protected Sub OnSelectedEventChanged()
        Dim newEventArgs = New RoutedEventArgs(SelectedEventChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' SelectedEventChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly SelectedEventChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the SelectedEventProperty dependency property changes.
    ''' </summary>
    Public Custom Event SelectedEventChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Handlers are stored by the WPF routed-event system on this element, not in a
            ' delegate field, so they also fire for SelectedEventChanged bubbling up from another
            ' instance of this control nested inside it.
            Me.AddHandler(SelectedEventChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedEventChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' The sender argument is dropped: UIElement.RaiseEvent routes e from this element,
            ' with the routed event named inside e.
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Runs only after the SelectedTime guard sees a different DateTime.
    ''' </summary>
    Protected Sub OnSelectedTimeChanged()
        Dim newEventArgs = New RoutedEventArgs(SelectedTimeChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' SelectedTimeChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly SelectedTimeChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the SelectedTimeProperty dependency property changes.
    ''' </summary>
    Public Custom Event SelectedTimeChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Because the event bubbles, an ancestor can call AddHandler with
            ' SelectedTimeChangedEvent to hear changes from any such control below it.
            Me.AddHandler(SelectedTimeChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedTimeChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised only after the SelectedGroup guard sees a value that is not Equal to the previous
    ''' one.
    ''' </summary>
    Protected Sub OnSelectedGroupChanged()
        Dim newEventArgs = New RoutedEventArgs(SelectedGroupChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' SelectedGroupChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly SelectedGroupChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the SelectedGroupProperty dependency property changes.
    ''' </summary>
    Public Custom Event SelectedGroupChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Stored through UIElement.AddHandler, as with the other custom events here, so
            ' removal must use the same delegate instance.
            Me.AddHandler(SelectedGroupChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedGroupChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' For HeadersSource, this runs after SetTimelineHeaders, so handlers observe timelines that
    ''' already hold the new headers.
    ''' </summary>
    Protected Sub OnHeadersSourceChanged()
        Dim newEventArgs = New RoutedEventArgs(HeadersSourceChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' HeadersSourceChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly HeadersSourceChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the HeadersSourceProperty dependency property changes.
    ''' </summary>
    Public Custom Event HeadersSourceChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeadersSourceChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeadersSourceChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised after the rows of the new TimelinesSource have received the current headers.
    ''' </summary>
    Protected Sub OnTimelinesSourceChanged()
        Dim newEventArgs = New RoutedEventArgs(TimelinesSourceChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' TimelinesSourceChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly TimelinesSourceChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the TimelinesSourceProperty dependency property changes.
    ''' </summary>
    Public Custom Event TimelinesSourceChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(TimelinesSourceChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(TimelinesSourceChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' The args carry no previous value, so a listener that needs the old start must keep it
    ''' itself.
    ''' </summary>
    Protected Sub OnStartTimeVisualizedChanged()
        Dim newEventArgs = New RoutedEventArgs(StartTimeVisualizedChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' StartTimeVisualizedChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly StartTimeVisualizedChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the StartTimeVisualizedProperty dependency property changes.
    ''' </summary>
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

    ''' <summary>
    ''' Same pattern as the start: the event is raised only after a DateTime that differs in ticks.
    ''' </summary>
    Protected Sub OnEndTimeVisualizedChanged()
        Dim newEventArgs = New RoutedEventArgs(EndTimeVisualizedChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' EndTimeVisualizedChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly EndTimeVisualizedChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the EndTimeVisualizedProperty dependency property changes.
    ''' </summary>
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

    ''' <summary>
    ''' Raised after a change that differs in ticks; listeners read DailyStartTimeShown for the new
    ''' bound.
    ''' </summary>
    Protected Sub OnDailyStartTimeShownChanged()
        Dim newEventArgs = New RoutedEventArgs(DailyStartTimeShownChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' DailyStartTimeShownChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly DailyStartTimeShownChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the DailyStartTimeShownProperty dependency property changes.
    ''' </summary>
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

    ''' <summary>
    ''' Raised after a change to the daily end; the class leaves any reconciliation with the start
    ''' to its listeners.
    ''' </summary>
    Protected Sub OnDailyEndTimeShownChanged()
        Dim newEventArgs = New RoutedEventArgs(DailyEndTimeShownChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' DailyEndTimeShownChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly DailyEndTimeShownChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the DailyEndTimeShownProperty dependency property changes.
    ''' </summary>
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

    ''' <summary>
    ''' ColumnWidth changes are only announced; this class does no relayout of its own.
    ''' </summary>
    Protected Sub OnColumnWidthChanged()
        Dim newEventArgs = New RoutedEventArgs(ColumnWidthChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' ColumnWidthChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly ColumnWidthChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the ColumnWidthProperty dependency property changes.
    ''' </summary>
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

    ''' <summary>
    ''' FontInfo changes are announced the same way; controls still on the shared default raise this
    ''' only once a different FontInfo is assigned.
    ''' </summary>
    Protected Sub OnFontInfoChanged()
        Dim newEventArgs = New RoutedEventArgs(FontInfoChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' FontInfoChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly FontInfoChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the FontInfoProperty dependency property changes.
    ''' </summary>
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

    ''' <summary>
    ''' Announces a MinRowHeight change that passed the exact Double comparison.
    ''' </summary>
    Protected Sub OnMinRowHeightChanged()
        Dim newEventArgs = New RoutedEventArgs(MinRowHeightChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' MinRowHeightChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly MinRowHeightChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the MinRowHeightProperty dependency property changes.
    ''' </summary>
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

    ''' <summary>
    ''' Raised when a different ContextMenu object has been assigned.
    ''' </summary>
    Protected Sub OnCellContextMenuChanged()
        Dim newEventArgs = New RoutedEventArgs(CellContextMenuChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' CellContextMenuChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly CellContextMenuChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the CellContextMenuProperty dependency property changes.
    ''' </summary>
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

    ''' <summary>
    ''' Raised when TimeUnit changes by any number of ticks.
    ''' </summary>
    Protected Sub OnTimeUnitChanged()
        Dim newEventArgs = New RoutedEventArgs(TimeUnitChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub

    ''' <summary>
    ''' TimeUnitChanged Routed Event
    ''' </summary>
    Public Shared ReadOnly TimeUnitChangedEvent As RoutedEvent

    ''' <summary>
    ''' Occurs when the TimeUnitProperty dependency property changes.
    ''' </summary>
    Public Custom Event TimeUnitChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(TimeUnitChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(TimeUnitChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


    ''' <summary>
    ''' Registers the fourteen bubbling routed events, one for each property that has a change
    ''' callback; the Shared ReadOnly fields can be assigned only here. The shared field and
    ''' property initializers above, including every DependencyProperty.Register, have already run
    ''' in textual order. WPF refuses a second registration of the same name for this owner type, so
    ''' each name appears once.
    ''' </summary>
    Shared Sub New()
        ' Bubble routing lets ancestors listen, and RoutedEventHandler matches the plain
        ' RoutedEventArgs built by the On methods.
        SelectedEventChangedEvent = EventManager.RegisterRoutedEvent("SelectedEventChanged", RoutingStrategy.Bubble,
                                                                     GetType(RoutedEventHandler),
                                                                     GetType(DailyPeriodTimelineVisualizerControl))
        SelectedTimeChangedEvent = EventManager.RegisterRoutedEvent("SelectedTimeChanged", RoutingStrategy.Bubble,
                                                                    GetType(RoutedEventHandler),
                                                                    GetType(DailyPeriodTimelineVisualizerControl))
        SelectedGroupChangedEvent = EventManager.RegisterRoutedEvent("SelectedGroupChanged", RoutingStrategy.Bubble,
                                                                     GetType(RoutedEventHandler),
                                                                     GetType(DailyPeriodTimelineVisualizerControl))
        HeadersSourceChangedEvent = EventManager.RegisterRoutedEvent("HeadersSourceChanged", RoutingStrategy.Bubble,
                                                                     GetType(RoutedEventHandler),
                                                                     GetType(DailyPeriodTimelineVisualizerControl))
        TimelinesSourceChangedEvent = EventManager.RegisterRoutedEvent("TimelinesSourceChanged", RoutingStrategy.Bubble,
                                                                       GetType(RoutedEventHandler),
                                                                       GetType(DailyPeriodTimelineVisualizerControl))
        StartTimeVisualizedChangedEvent = EventManager.RegisterRoutedEvent("StartTimeVisualizedChanged",
                                                                           RoutingStrategy.Bubble,
                                                                           GetType(RoutedEventHandler),
                                                                           GetType(DailyPeriodTimelineVisualizerControl))
        EndTimeVisualizedChangedEvent = EventManager.RegisterRoutedEvent("EndTimeVisualizedChanged",
                                                                         RoutingStrategy.Bubble,
                                                                         GetType(RoutedEventHandler),
                                                                         GetType(DailyPeriodTimelineVisualizerControl))
        DailyStartTimeShownChangedEvent = EventManager.RegisterRoutedEvent("DailyStartTimeShownChanged",
                                                                           RoutingStrategy.Bubble,
                                                                           GetType(RoutedEventHandler),
                                                                           GetType(DailyPeriodTimelineVisualizerControl))
        DailyEndTimeShownChangedEvent = EventManager.RegisterRoutedEvent("DailyEndTimeShownChanged",
                                                                         RoutingStrategy.Bubble,
                                                                         GetType(RoutedEventHandler),
                                                                         GetType(DailyPeriodTimelineVisualizerControl))
        ColumnWidthChangedEvent = EventManager.RegisterRoutedEvent("ColumnWidthChanged", RoutingStrategy.Bubble,
                                                                   GetType(RoutedEventHandler),
                                                                   GetType(DailyPeriodTimelineVisualizerControl))
        FontInfoChangedEvent = EventManager.RegisterRoutedEvent("FontInfoChanged", RoutingStrategy.Bubble,
                                                                GetType(RoutedEventHandler),
                                                                GetType(DailyPeriodTimelineVisualizerControl))
        MinRowHeightChangedEvent = EventManager.RegisterRoutedEvent("MinRowHeightChanged", RoutingStrategy.Bubble,
                                                                    GetType(RoutedEventHandler),
                                                                    GetType(DailyPeriodTimelineVisualizerControl))
        CellContextMenuChangedEvent = EventManager.RegisterRoutedEvent("CellContextMenuChanged", RoutingStrategy.Bubble,
                                                                       GetType(RoutedEventHandler),
                                                                       GetType(DailyPeriodTimelineVisualizerControl))
        ' A new property with a change event needs its own registration here, along with its
        ' field, its On method and its custom event, following the same pattern.
        TimeUnitChangedEvent = EventManager.RegisterRoutedEvent("TimeUnitChanged", RoutingStrategy.Bubble,
                                                                GetType(RoutedEventHandler),
                                                                GetType(DailyPeriodTimelineVisualizerControl))

    End Sub
    ''' <summary>
    ''' Initializes a new instance of the DailyPeriodTimelineVisualizerControl class.
    ''' </summary>
    Public Sub New()
        ' Required to initialize variables
        InitializeComponent()
    End Sub

End Class
