Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Ixtelix.Windows.Tools
Imports System.Collections.ObjectModel
Imports Ixtelix.Core
Imports System.Windows.Data

Partial Friend Class HeaderControl
    Inherits UserControl

    ''' <summary>
    ''' Provide populating of <see cref="Headers"/> collection when the <see cref="UseDayTimeUnit"/> property is set to True
    ''' </summary>
    Private Sub GenerateHeadersWithDayTimeUnit()
        'Init
        HeaderGrid.ColumnDefinitions.Clear()
        ' Both layouts build into the same HeaderGrid, so the columns and children of the
        ' previous build are dropped first.
        HeaderGrid.Children.Clear()
        ' The list is collected locally and published only at the end, so Headers never
        ' exposes a half-filled list.
        Dim _headersList As New List(Of Header)

        ' Add Border and TextBlock for markup setted dates
        Dim _titleColumnDef As New ColumnDefinition()
        _titleColumnDef.Width = GridLength.Auto
        HeaderGrid.ColumnDefinitions.Add(_titleColumnDef)
        ' Month names follow the current culture. The title shows only the dates of the range,
        ' not its times.
        Dim _titleBorder = CreateBorderWithTextBlock($"{StartTimeVisualized.ToString("dd MMMM yyyy")} - {EndTimeVisualized.ToString("dd MMMM yyyy")}")
        HeaderGrid.Children.Add(_titleBorder)

        ' Create month, week, day headers when GroupDaysInWeeks is setted to true
        If GroupDaysInWeeks Then
            Dim _weeksGrid = New Grid()
            Grid.SetRow(_weeksGrid, 1)
            HeaderGrid.Children.Add(_weeksGrid)

            FillWeeksGrid(_weeksGrid, _headersList)


            ' Create simple day headers when GroupDaysInWeeks is setted to false
        Else
            ' Only whole days count; the times on the start and end are dropped.
            Dim _startDay As Date = StartTimeVisualized.Date
            Dim _endDay As Date = EndTimeVisualized.Date

            'Correct start and end day when ShowOnlyWorkingDay is setted to true
            If ShowOnlyWorkingDays Then
                ' Start and end days that DayCalculationsHelper counts as weekend are moved
                ' with GetNextMonday and GetLastFriday. FillDaysGrid also skips Saturday and
                ' Sunday on its own.
                If DayCalculationsHelper.IsWeekendDay(_startDay) Then _startDay = DayCalculationsHelper.GetNextMonday(_startDay)
                If DayCalculationsHelper.IsWeekendDay(_endDay) Then _endDay = DayCalculationsHelper.GetLastFriday(_endDay)
            End If

            Dim _daysGrid = New Grid()
            Grid.SetRow(_daysGrid, 1)
            HeaderGrid.Children.Add(_daysGrid)

            FillDaysGrid(_daysGrid, _headersList, _startDay, _endDay)

        End If

        'Update Headers property
        SetValue(HeadersPropertyKey, _headersList)
    End Sub

    ''' <summary>
    ''' Fill headers of the weeks grid 
    ''' </summary>
    Private Sub FillWeeksGrid(weeksGrid As Grid, headers As List(Of Header))
        'Add Row Definitions
        Dim _rowDef = New RowDefinition
        _rowDef.Height = GridLength.Auto
        weeksGrid.RowDefinitions.Add(_rowDef)
        _rowDef = New RowDefinition()
        _rowDef.Height = GridLength.Auto
        weeksGrid.RowDefinitions.Add(_rowDef)

        ' Correct start and end day when ShowOnlyWorkingDay is setted to true
        Dim _startDay = StartTimeVisualized.Date
        Dim _endDay = EndTimeVisualized.Date

        ' This is the same adjustment as in the ungrouped path. It is needed here because the
        ' week groups take their bounds from these days.
        If ShowOnlyWorkingDays Then
            If DayCalculationsHelper.IsWeekendDay(_startDay) Then _startDay = DayCalculationsHelper.GetNextMonday(_startDay)
            If DayCalculationsHelper.IsWeekendDay(_endDay) Then _endDay = DayCalculationsHelper.GetLastFriday(_endDay)
        End If

        Dim _nextStartDay = _startDay
        Dim i = 0

        ' The end day is included: the loop runs while the group start is before the midnight
        ' that follows _endDay.
        Do While (_nextStartDay < _endDay.Date.AddDays(1))
            Dim _weekEndDay = _nextStartDay.GetWeekEndDate(WeekStartsAt)
            ' The last group is clipped to _endDay, so a range that ends mid-week gets a short
            ' final group.
            If _weekEndDay.Date > _endDay.Date Then
                _weekEndDay = _endDay.Date
            End If

            'Create the column definition for week header Border
            Dim _columnDef = New ColumnDefinition()
            _columnDef.Width = GridLength.Auto
            weeksGrid.ColumnDefinitions.Add(_columnDef)

            ' The label is the week number of the group's first day, computed with
            ' WeekStartsAt as the first weekday.
            Dim _headerBorder = CreateBorderWithTextBlock($"Week {_nextStartDay.GetWeekOfYear(WeekStartsAt)}", TextAlignment.Center)
            Grid.SetRow(_headerBorder, 0)
            Grid.SetColumn(_headerBorder, i)
            weeksGrid.Children.Add(_headerBorder)

            Dim _dayGrid = New Grid()
            Grid.SetRow(_dayGrid, 1)
            Grid.SetColumn(_dayGrid, i)
            weeksGrid.Children.Add(_dayGrid)

            ' Each group's days are appended to the shared list, so Headers stays in date
            ' order across weeks.
            FillDaysGrid(_dayGrid, headers, _nextStartDay, _weekEndDay)
            i += 1
            ' The next group starts the day after this one ends, so groups neither overlap nor
            ' leave gaps.
            _nextStartDay = _weekEndDay.AddDays(1)
        Loop
    End Sub

    ''' <summary>
    ''' Fill headers of the days grid 
    ''' </summary>
    Private Sub FillDaysGrid(daysGrid As Grid, headers As List(Of Header), startDay As Date, endDay As Date)
        'Add Row Definition for Day headers
        Dim _rowDef = New RowDefinition()
        _rowDef.Height = GridLength.Auto
        daysGrid.RowDefinitions.Add(_rowDef)

        'Add Row Definitions for subdivisions
        Select Case DaySubdivision
            ' The second row is needed only for half and quarter days. The quarter row itself
            ' sits inside each half-day grid.
            Case DaySubdivision.Half, DaySubdivision.Quarter
                _rowDef = New RowDefinition()
                _rowDef.Height = GridLength.Auto
                daysGrid.RowDefinitions.Add(_rowDef)
        End Select


        ' The column index i counts only days that got a column, so skipped weekend days leave
        ' no empty columns.
        Dim _nextDay = startDay.Date
        Dim i = 0
        Do While (_nextDay < endDay.Date.AddDays(1))
            If ShowOnlyWorkingDays Then
                ' Weekend days here are fixed to Saturday and Sunday, whatever the culture.
                If _nextDay.DayOfWeek = DayOfWeek.Saturday OrElse _nextDay.DayOfWeek = DayOfWeek.Sunday Then
                    _nextDay = _nextDay.AddDays(1)
                    ' Continue skips the column and the i increment, but it still moves on to
                    ' the next day.
                    Continue Do
                End If
            End If


            'Create the column definition for day headers Border
            Dim _columnDef = New ColumnDefinition()
            _columnDef.Width = GridLength.Auto
            daysGrid.ColumnDefinitions.Add(_columnDef)

            ' Create day header Border
            Dim _dayBorder = CreateBorderWithTextBlock(_nextDay.ToString("ddd, dd MMMM"), TextAlignment.Left)
            Grid.SetRow(_dayBorder, 0)
            Grid.SetColumn(_dayBorder, i)
            daysGrid.Children.Add(_dayBorder)

            ' Create day subdivision headers
            Select Case DaySubdivision
                Case DaySubdivision.Half, DaySubdivision.Quarter
                    Dim _halfSbdvGrid = New Grid()
                    Grid.SetRow(_halfSbdvGrid, 1)
                    Grid.SetColumn(_halfSbdvGrid, i)
                    daysGrid.Children.Add(_halfSbdvGrid)
                    ' In subdivided mode the day border gets no width binding. The Header
                    ' entries come from the half or quarter slots instead.
                    FillDaySubdivisionsGrid(_halfSbdvGrid, _nextDay, headers)
                Case Else
                    ' Without subdivision the day border is itself the slot. Its width is
                    ' DaySubdivisionWidth, and it adds one Header at midnight.
                    SetHeaderWidthBinding(_dayBorder, "DaySubdivisionWidth", Nothing)
                    headers.Add(New Header(_nextDay))
            End Select

            i += 1
            _nextDay = _nextDay.AddDays(1)
        Loop
    End Sub

    ''' <summary>
    ''' Fill headers of day subdivisions grid
    ''' </summary>
    Private Sub FillDaySubdivisionsGrid(daySubdivsGrid As Grid, day As Date, headers As List(Of Header))
        'Add Row Definition for headers of half day subdivisions
        Dim _rowDef = New RowDefinition()
        _rowDef.Height = GridLength.Auto
        daySubdivsGrid.RowDefinitions.Add(_rowDef)

        'Add Row Definition for headers of quarter subdivisions
        Select Case DaySubdivision
            Case DaySubdivision.Quarter
                _rowDef = New RowDefinition()
                _rowDef.Height = GridLength.Auto
                daySubdivsGrid.RowDefinitions.Add(_rowDef)
        End Select

        ' Each day gets two half-day slots, at 00:00 and 12:00.
        Dim _endDate = day.Date.AddDays(1)
        Dim _nextDate = day.Date
        Dim i = 0
        Dim _divisionTimeUnit As New TimeSpan(0, 12, 0, 0)
        ' In Quarter mode a half-day border spans two quarter slots, so its width binding goes
        ' through this converter with a factor of 2.
        Dim _multiplyByFactorConverter As New MultiplyByFactorConverter(2)

        Do While (_nextDate < _endDate)
            'Create column definition for header Border 
            Dim _columnDef = New ColumnDefinition()
            _columnDef.Width = GridLength.Auto
            daySubdivsGrid.ColumnDefinitions.Add(_columnDef)

            ' Create header Border
            Dim _headerBorder As Border
            ' The label depends only on whether the slot starts before noon. With 12-hour
            ' steps from midnight, the first half gets one label and the second half the
            ' other.
            If _nextDate.Hour < 12 Then
                _headerBorder = CreateBorderWithTextBlock("Vormittag", TextAlignment.Center)
            Else
                _headerBorder = CreateBorderWithTextBlock("Nachmittag", TextAlignment.Center)
            End If
            Grid.SetRow(_headerBorder, 0)
            Grid.SetColumn(_headerBorder, i)
            daySubdivsGrid.Children.Add(_headerBorder)

            Select Case DaySubdivision
                Case DaySubdivision.Quarter
                    SetHeaderWidthBinding(_headerBorder, "DaySubdivisionWidth", _multiplyByFactorConverter)

                    Dim _quarterSbdvGrid = New Grid()
                    Grid.SetRow(_quarterSbdvGrid, 1)
                    Grid.SetColumn(_quarterSbdvGrid, i)
                    daySubdivsGrid.Children.Add(_quarterSbdvGrid)
                    FillQuarterSubdivisionsGrid(_quarterSbdvGrid, _nextDate, headers)
                Case Else
                    ' In Half mode the half-day border is the slot and adds its own Header.
                    SetHeaderWidthBinding(_headerBorder, "DaySubdivisionWidth")
                    headers.Add(New Header(_nextDate))
            End Select

            i += 1
            _nextDate = _nextDate.Add(_divisionTimeUnit)
        Loop
    End Sub

    ''' <summary>
    ''' Fill headers of quarter subdivisions grid
    ''' </summary>
    Private Sub FillQuarterSubdivisionsGrid(quarterDivsGrid As Grid, halfDay As Date, headers As List(Of Header))
        'Add Row Definition for headers of quarter subdivisions
        Dim _rowDef = New RowDefinition()
        _rowDef.Height = GridLength.Auto
        quarterDivsGrid.RowDefinitions.Add(_rowDef)

        ' Each half day gets two quarter slots: 00:00 and 06:00 in the first half, 12:00 and
        ' 18:00 in the second.
        Dim _endDate = halfDay.AddHours(12)
        Dim _nextDate = halfDay
        Dim i = 0
        Dim _divisionTimeUnit As New TimeSpan(0, 6, 0, 0)

        Do While (_nextDate < _endDate)
            'Create column definition for header Border 
            Dim _columnDef = New ColumnDefinition()
            _columnDef.Width = GridLength.Auto
            quarterDivsGrid.ColumnDefinitions.Add(_columnDef)

            ' Create header Border
            Dim _headerBorder As New Border()
            ' Quarter slots are bare borders with no text and no BorderBase style; they show
            ' only their bound width.
            Grid.SetRow(_headerBorder, 0)
            Grid.SetColumn(_headerBorder, i)
            quarterDivsGrid.Children.Add(_headerBorder)

            SetHeaderWidthBinding(_headerBorder, "DaySubdivisionWidth")
            headers.Add(New Header(_nextDate))

            i += 1
            _nextDate = _nextDate.Add(_divisionTimeUnit)
        Loop
    End Sub

    ''' <summary>
    ''' Generates a <see cref="Border"/> with a <see cref="TextBlock"/> child
    ''' </summary>
    Private Function CreateBorderWithTextBlock(text As String, Optional textAlignment As TextAlignment = TextAlignment.Left) As Border
        ' Me.Resources searches only this control's own dictionary. It does not search
        ' ancestors or application resources the way FindResource does.
        Dim _headerBorder As New Border With {
            .Style = DirectCast(Me.Resources("BorderBase"), Style)
        }
        Dim _headerTextBlock As New TextBlock() With {
            .Text = text,
            .TextAlignment = textAlignment,
            .Margin = New Thickness(5)
        }

        ' Each call makes a new Border and TextBlock, because a WPF element can have only one
        ' parent.
        _headerBorder.Child = _headerTextBlock

        Return _headerBorder
    End Function

    ''' <summary>
    ''' Sets the Binding of a header Border's Width Property
    ''' </summary>
    Private Sub SetHeaderWidthBinding(header As Border, propertyPath As String, Optional converter As IValueConverter = Nothing)
        Dim _wBinding = New Binding
        ' The source is this control, not the DataContext, so the path resolves against its
        ' own width properties whatever the DataContext is.
        _wBinding.Source = Me
        _wBinding.Path = New PropertyPath(propertyPath)
        ' The binding is OneWay because the width properties are read-only and take no value
        ' back.
        _wBinding.Mode = BindingMode.OneWay
        _wBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        _wBinding.Converter = converter
        ' The bound Width decides the size of each Auto column, so all slots of one kind share
        ' one width.
        header.SetBinding(Border.WidthProperty, _wBinding)
    End Sub

    ''' <summary>
    ''' Provide populating of <see cref="Headers"/> collection when the <see cref="UseDayTimeUnit"/> property is set to False
    ''' </summary>
    Private Sub GenerateHeadersWithHourTimeUnit()
        'Init
        HeaderGrid.ColumnDefinitions.Clear()
        HeaderGrid.Children.Clear()
        Dim _headersList As New List(Of Header)

        ' There is one day column per calendar day, from the start date to the end date
        ' inclusive. ShowOnlyWorkingDays is not applied in this layout.
        Dim _nextDate = StartTimeVisualized.Date
        Dim i = 0
        Do While (_nextDate < EndTimeVisualized.Date.AddDays(1))

            ' Add Column Definitions
            Dim _colDef = New ColumnDefinition()
            _colDef.Width = GridLength.Auto
            HeaderGrid.ColumnDefinitions.Add(_colDef)

            ' Add Border and TextBlock for day headers
            Dim _dayBorder As Border = CreateBorderWithTextBlock(_nextDate.ToString("dddd, dd MMMM yyyy"))
            Grid.SetRow(_dayBorder, 0)
            Grid.SetColumn(_dayBorder, i)
            HeaderGrid.Children.Add(_dayBorder)

            Dim _dailyHoursGrid = New Grid
            Grid.SetRow(_dailyHoursGrid, 1)
            Grid.SetColumn(_dailyHoursGrid, i)
            HeaderGrid.Children.Add(_dailyHoursGrid)

            ' The hour slots of all days go into one list, day after day.
            FillHoursGrid(_dailyHoursGrid, _nextDate, _headersList)

            i += 1
            _nextDate = _nextDate.AddDays(1)
        Loop

        'Update Headers property
        SetValue(HeadersPropertyKey, _headersList)
    End Sub

    ''' <summary>
    ''' Fill headers of the hours grid when HourTimeUnit should be shown 
    ''' </summary>
    Private Sub FillHoursGrid(hoursGrid As Grid, day As Date, headers As List(Of Header))
        'Add Row Definition for Hour headers
        Dim _rowDef = New RowDefinition()
        _rowDef.Height = GridLength.Auto
        hoursGrid.RowDefinitions.Add(_rowDef)

        'Add Row Definitions for subdivisions
        Select Case HourSubdivision
            Case HourSubdivision.Half, HourSubdivision.Quarter
                _rowDef = New RowDefinition()
                _rowDef.Height = GridLength.Auto
                hoursGrid.RowDefinitions.Add(_rowDef)
        End Select

        'Generate hours subdivisions
        Dim _endTime = day.Date.Add(DailyEndTimeShown)
        ' Hours are placed from the day's midnight plus the daily offsets.
        Dim _nextTime = day.Date.Add(DailyStartTimeShown)
        Dim i = 0
        ' The end time is included. For example, 08:00 to 17:00 gives 10 hour columns, or 40
        ' Header entries per day with Quarter.
        Do While (_nextTime <= _endTime)
            ' Add Column Definitions
            Dim _colDef = New ColumnDefinition()
            _colDef.Width = GridLength.Auto
            hoursGrid.ColumnDefinitions.Add(_colDef)

            ' Add Border and TextBlock for hours headers
            Dim _hourBorder = CreateBorderWithTextBlock(_nextTime.ToShortTimeString())
            Grid.SetRow(_hourBorder, 0)
            Grid.SetColumn(_hourBorder, i)
            hoursGrid.Children.Add(_hourBorder)

            'Add Border and TextBlock for hour subdivisions directly or their subdivisions to this one
            Select Case HourSubdivision
                Case HourSubdivision.Half, HourSubdivision.Quarter
                    Dim _hourSbdvGrid = New Grid()
                    Grid.SetRow(_hourSbdvGrid, 1)
                    Grid.SetColumn(_hourSbdvGrid, i)
                    hoursGrid.Children.Add(_hourSbdvGrid)
                    FillHourSubdivisionsGrid(_hourSbdvGrid, _nextTime, headers)
                Case Else
                    ' Without subdivision the hour border is the slot and adds one Header at
                    ' its start time.
                    SetHeaderWidthBinding(_hourBorder, "HourSubdivisionWidth")
                    headers.Add(New Header(_nextTime))
            End Select

            i += 1
            ' Steps are whole hours from DailyStartTimeShown, so a start of 08:30 gives
            ' columns at 08:30, 09:30 and so on.
            _nextTime = _nextTime.AddHours(1)
        Loop
    End Sub

    ''' <summary>
    ''' Fill headers of hour subdivisions grid when Minutes Unit should be shown
    ''' </summary>
    Private Sub FillHourSubdivisionsGrid(hourSubdivsGrid As Grid, hour As DateTime, headers As List(Of Header))
        'Add Row Definition for hour subdivsions
        Dim _rowDef = New RowDefinition()
        _rowDef.Height = GridLength.Auto
        hourSubdivsGrid.RowDefinitions.Add(_rowDef)

        'Add Column Definitions for subdivisions
        Dim _endDateTime = hour.AddHours(1)
        Dim _nextDateTime = hour
        Dim i = 0
        ' Read after OnHourSubdivisionChanged has stored the unit: 30 minutes for Half, 15 for
        ' Quarter.
        Dim _divisionTimeUnit As TimeSpan = HourSubdivisionTimeUnit

        ' Slots fill the hour from its start. With Quarter and an hour that starts at 08:30,
        ' the labels are 30, 45, 00 and 15.
        Do While (_nextDateTime < _endDateTime)
            'Create columnDefinition for subdivision Border 
            Dim _colDef = New ColumnDefinition()
            _colDef.Width = GridLength.Auto
            hourSubdivsGrid.ColumnDefinitions.Add(_colDef)

            ' Add Border and TextBlock for subdivision headers
            Dim _hourSubdivBorder = CreateBorderWithTextBlock(_nextDateTime.Minute.ToString("D2"))
            Grid.SetRow(_hourSubdivBorder, 0)
            Grid.SetColumn(_hourSubdivBorder, i)
            hourSubdivsGrid.Children.Add(_hourSubdivBorder)

            SetHeaderWidthBinding(_hourSubdivBorder, "HourSubdivisionWidth")
            headers.Add(New Header(_nextDateTime))

            i += 1
            _nextDateTime = _nextDateTime.Add(_divisionTimeUnit)
        Loop
    End Sub

    ''' <summary>
    ''' Provide populating of <see cref="Headers"/> collection
    ''' </summary>
    Private Sub GenerateHeaders()
        'Remove old Headers
        MyBase.SetValue(HeadersPropertyKey, Nothing)

        'Generate headers for day timeunit
        If UseDayTimeUnit Then
            ' Headers was set to Nothing just before, so listeners get HeadersChanged once now
            ' and again when the layout publishes its new list.
            GenerateHeadersWithDayTimeUnit()

            'Generate headers for hour timeunit
        Else
            GenerateHeadersWithHourTimeUnit()

        End If
    End Sub

    ''' <summary>
    ''' This method is invoked when the <see cref="FontInfoProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnFontInfoChanged()
        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.FontInfoChangedEvent)
        ' With bubble routing the event is raised on this control and then on each ancestor.
        Me.RaiseEvent(_e)
    End Sub

    ''' <Summary>
    ''' Occurs when the FontInfo property has changed
    ''' </Summary>
    Public Custom Event FontInfoChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.FontInfoChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.FontInfoChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' The sender argument is not used. When the args carry no source, WPF sets the
            ' event source to this control.
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="WeekStartsAtProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnWeekStartsAtChanged()
        If UseDayTimeUnit AndAlso GroupDaysInWeeks Then
            ' Headers are rebuilt only when week groups are on screen.
            GenerateHeaders()
        End If

        ' Raised after any rebuild, so handlers see the new Headers.
        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.WeekStartsAtChangedEvent)
        Me.RaiseEvent(_e)
    End Sub

    ''' <Summary>
    ''' Occurs when the WeekStartsAt property has changed
    ''' </Summary>
    Public Custom Event WeekStartsAtChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.WeekStartsAtChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.WeekStartsAtChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="HeadersProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnHeadersChanged()
        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.HeadersChangedEvent)
        Me.RaiseEvent(_e)
    End Sub

    ''' <Summary>
    ''' Occurs when the Headers property has changed
    ''' </Summary>
    Public Custom Event HeadersChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.HeadersChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.HeadersChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="DaySubdivisionWidthProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnDaySubdivisionWidthChanged()
        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.DaySubdivisionWidthChangedEvent)
        Me.RaiseEvent(_e)
    End Sub

    ''' <Summary>
    ''' Occurs when the DaySubdivisionWidth property has changed
    ''' </Summary>
    Public Custom Event DaySubdivisionWidthChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.DaySubdivisionWidthChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.DaySubdivisionWidthChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="HourSubdivisionWidthProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnHourSubdivisionWidthChanged()
        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.HourSubdivisionWidthChangedEvent)
        Me.RaiseEvent(_e)
    End Sub

    ''' <Summary>
    ''' Occurs when the HourSubdivisionWidth property has changed
    ''' </Summary>
    Public Custom Event HourSubdivisionWidthChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.HourSubdivisionWidthChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.HourSubdivisionWidthChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="HourSubdivisionTimeUnitProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnHourSubdivisionTimeUnitChanged()
        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.HourSubdivisionTimeUnitChangedEvent)
        Me.RaiseEvent(_e)
    End Sub

    ''' <Summary>
    ''' Occurs when the HourSubdivisionTimeUnit property has changed
    ''' </Summary>
    Public Custom Event HourSubdivisionTimeUnitChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.HourSubdivisionTimeUnitChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.HourSubdivisionTimeUnitChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="DaySubdivisionTimeUnitProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnDaySubdivisionTimeUnitChanged()
        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.DaySubdivisionTimeUnitChangedEvent)
        Me.RaiseEvent(_e)
    End Sub

    ''' <Summary>
    ''' Occurs when the DaySubdivisionTimeUnit property has changed
    ''' </Summary>
    Public Custom Event DaySubdivisionTimeUnitChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.DaySubdivisionTimeUnitChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.DaySubdivisionTimeUnitChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="HourSubdivisionProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnHourSubdivisionChanged()
        'Update HourSubdivisionWidth
        SetValue(HourSubdivisionWidthPropertyKey, ColumnWidth / HourSubdivision)

        'Update HourSubdivisionTimeUnit
        Select Case HourSubdivision
            ' Width and unit are stored before the rebuild below, because
            ' FillHourSubdivisionsGrid reads HourSubdivisionTimeUnit. Their changed events
            ' therefore fire before the rebuild and before HourSubdivisionChanged. Values not
            ' listed leave the previous unit in place.
            Case HourSubdivision.None
                SetValue(HourSubdivisionTimeUnitPropertyKey, New TimeSpan(0, 1, 0, 0))
            Case HourSubdivision.Half
                SetValue(HourSubdivisionTimeUnitPropertyKey, New TimeSpan(0, 0, 30, 0))
            Case HourSubdivision.Quarter
                SetValue(HourSubdivisionTimeUnitPropertyKey, New TimeSpan(0, 0, 15, 0))
        End Select

        'Update Headers
        If Not UseDayTimeUnit Then
            ' The day layout does not use HourSubdivision, so only the hour layout is rebuilt.
            GenerateHeaders()
        End If

        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.HourSubdivisionChangedEvent)
        Me.RaiseEvent(_e)
    End Sub

    ''' <Summary>
    ''' Occurs when the HourSubdivision property has changed
    ''' </Summary>
    Public Custom Event HourSubdivisionChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.HourSubdivisionChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.HourSubdivisionChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="DaySubdivisionProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnDaySubdivisionChanged()
        'Update DaySubdivisionWidth
        SetValue(DaySubdivisionWidthPropertyKey, ColumnWidth / DaySubdivision)

        'Update DaySubdivisionTimeUnit
        Select Case DaySubdivision
            ' The same order applies as for hours. The day builders read DaySubdivision
            ' directly, and the width above divides ColumnWidth by the enum's numeric value.
            Case DaySubdivision.None
                SetValue(DaySubdivisionTimeUnitPropertyKey, New TimeSpan(1, 0, 0, 0))
            Case DaySubdivision.Half
                SetValue(DaySubdivisionTimeUnitPropertyKey, New TimeSpan(0, 12, 0, 0))
            Case DaySubdivision.Quarter
                SetValue(DaySubdivisionTimeUnitPropertyKey, New TimeSpan(0, 6, 0, 0))
        End Select

        'Update Headers
        If UseDayTimeUnit Then
            ' Only the day layout uses DaySubdivision.
            GenerateHeaders()
        End If

        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.DaySubdivisionChangedEvent)
        Me.RaiseEvent(_e)
    End Sub

    ''' <Summary>
    ''' Occurs when the DaySubdivisionProperty changes
    ''' </Summary>
    Public Custom Event DaySubdivisionChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.DaySubdivisionChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.DaySubdivisionChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="ColumnWidthProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnColumnWidthChanged()
        'Update DaySubdivisionWidth and HourSubdivisionWidth
        SetValue(DaySubdivisionWidthPropertyKey, ColumnWidth / DaySubdivision)
        ' Each width divides ColumnWidth by the numeric value of its subdivision enum. Bound
        ' borders resize without a rebuild.
        SetValue(HourSubdivisionWidthPropertyKey, ColumnWidth / HourSubdivision)

        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.ColumnWidthChangedEvent)
        Me.RaiseEvent(_e)
    End Sub
    ''' <Summary>
    ''' Occurs when the ColumnWidth property has changed
    ''' </Summary>
    Public Custom Event ColumnWidthChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.ColumnWidthChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.ColumnWidthChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="GroupDaysInWeeksProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnGroupDaysInWeeksChanged()
        ' Week grouping exists only in the day layout.
        If UseDayTimeUnit Then
            GenerateHeaders()
        End If

        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.GroupDaysInWeeksChangedEvent)
        Me.RaiseEvent(_e)
    End Sub
    ''' <Summary>
    ''' Occurs when the GroupDaysInWeeks property has changed
    ''' </Summary>
    Public Custom Event GroupDaysInWeeksChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.GroupDaysInWeeksChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.GroupDaysInWeeksChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="ShowOnlyWorkingDaysProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnShowOnlyWorkingDaysChanged()
        ' Weekend filtering applies only in the day layout.
        If UseDayTimeUnit Then
            GenerateHeaders()
        End If

        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.ShowOnlyWorkingDaysChangedEvent)
        Me.RaiseEvent(_e)
    End Sub
    ''' <Summary>
    ''' Occurs when the ShowOnlyWorkingDays property has changed
    ''' </Summary>
    Public Custom Event ShowOnlyWorkingDaysChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.ShowOnlyWorkingDaysChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.ShowOnlyWorkingDaysChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="UseDayTimeUnit"/> dependency property changes.
    ''' </summary>
    Protected Sub OnUseDayTimeUnitChanged()
        ' This always rebuilds, because the whole layout changes.
        GenerateHeaders()

        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.UseDayTimeUnitChangedEvent)
        Me.RaiseEvent(_e)
    End Sub
    ''' <Summary>
    ''' Occurs when the UseDayTimeUnit property has changed
    ''' </Summary>
    Public Custom Event UseDayTimeUnitChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.UseDayTimeUnitChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.UseDayTimeUnitChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="StartTimeVisualizedProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnStartTimeVisualizedChanged()
        ' Both layouts read StartTimeVisualized, so this always rebuilds.
        GenerateHeaders()

        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.StartTimeVisualizedChangedEvent)
        Me.RaiseEvent(_e)
    End Sub
    ''' <Summary>
    ''' Occurs when the StartTimeVisualized property has changed
    ''' </Summary>
    Public Custom Event StartTimeVisualizedChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.StartTimeVisualizedChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.StartTimeVisualizedChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="EndTimeVisualizedProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnEndTimeVisualizedChanged()
        GenerateHeaders()

        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.EndTimeVisualizedChangedEvent)
        Me.RaiseEvent(_e)
    End Sub
    ''' <Summary>
    ''' Occurs when the EndTimeVisualized property has changed
    ''' </Summary>
    Public Custom Event EndTimeVisualizedChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.EndTimeVisualizedChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.EndTimeVisualizedChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="DailyStartTimeShownProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnDailyStartTimeShownChanged()
        ' DailyStartTimeShown shapes only the hour columns.
        If Not UseDayTimeUnit Then
            GenerateHeaders()
        End If

        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.DailyStartTimeShownChangedEvent)
        Me.RaiseEvent(_e)
    End Sub
    ''' <Summary>
    ''' Occurs when the DailyStartTimeShown property has changed
    ''' </Summary>
    Public Custom Event DailyStartTimeShownChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.DailyStartTimeShownChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.DailyStartTimeShownChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' This method is invoked when the <see cref="DailyEndTimeShownProperty"/> dependency property changes.
    ''' </summary>
    Protected Sub OnDailyEndTimeShownChanged()
        ' DailyEndTimeShown shapes only the hour columns.
        If Not UseDayTimeUnit Then
            GenerateHeaders()
        End If

        Dim _e As RoutedEventArgs = New RoutedEventArgs(HeaderControl.DailyEndTimeShownChangedEvent)
        Me.RaiseEvent(_e)
    End Sub
    ''' <Summary>
    ''' Occurs when the DailyEndTimeShown property has changed
    ''' </Summary>
    Public Custom Event DailyEndTimeShownChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(HeaderControl.DailyEndTimeShownChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(HeaderControl.DailyEndTimeShownChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


End Class
