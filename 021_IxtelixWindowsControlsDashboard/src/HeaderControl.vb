' Exposes the header control's dependency properties as typed CLR properties; the getters and
' setters only read and write dependency property values. Setting a writable property runs its
' change callback, and many of those callbacks rebuild the header grid and the Headers list
' through GenerateHeaders. The four read-only properties are written only through private keys,
' when the subdivision or column width changes. Headers is the output: the list of time slots the
' grid was last built for.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Imports Ixtelix.Windows.Tools
Imports Ixtelix.Core

Partial Friend Class HeaderControl
    Inherits UserControl

    ''' <summary>
    ''' Serves as the default value of FontInfoProperty, so every control that never sets FontInfo
    ''' shares this one shared instance.
    ''' </summary>
    Public Shared ReadOnly Property DefaultFontInfo As FontInfo
        Get
            Return _DefaultFontInfo
        End Get
    End Property

    ''' <summary>
    ''' Any change rebuilds the headers in either time unit, and days run from this date's Date
    ''' through EndTimeVisualized's Date inclusive.
    ''' </summary>
    Public Property StartTimeVisualized As DateTime
        Get
            Return CDate(GetValue(StartTimeVisualizedProperty))
        End Get
        Set(value As DateTime)
            SetValue(StartTimeVisualizedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' If this date falls before StartTimeVisualized, the day loops never run and no day columns
    ''' are produced.
    ''' </summary>
    Public Property EndTimeVisualized As DateTime
        Get
            Return CDate(GetValue(EndTimeVisualizedProperty))
        End Get
        Set(value As DateTime)
            SetValue(EndTimeVisualizedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' In hour mode, hourly columns run from this offset to DailyEndTimeShown inclusive. With the
    ''' defaults of 0 and 23 hours, that gives 24 columns per day, 00:00 through 23:00.
    ''' </summary>
    Public Property DailyStartTimeShown As TimeSpan
        Get
            Dim _dailyStartTimeShown = GetValue(DailyStartTimeShownProperty)
            ' A Nothing value is read as TimeSpan.Zero, not passed to the cast.
            If _dailyStartTimeShown Is Nothing Then
                Return TimeSpan.Zero
            Else
                Return DirectCast(_dailyStartTimeShown, TimeSpan)
            End If
        End Get
        Set(value As TimeSpan)
            SetValue(DailyStartTimeShownProperty, value)
        End Set
    End Property

    Public Property DailyEndTimeShown As TimeSpan
        Get
            Dim _dailyEndTimeShown = GetValue(DailyEndTimeShownProperty)
            If _dailyEndTimeShown Is Nothing Then
                Return TimeSpan.Zero
            Else
                Return DirectCast(_dailyEndTimeShown, TimeSpan)
            End If
        End Get
        Set(value As TimeSpan)
            SetValue(DailyEndTimeShownProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Specify the value indicating if should be used UseDayTimeUnit
    ''' </summary>
    Public Property UseDayTimeUnit As Boolean
        Get
            Return CBool(GetValue(UseDayTimeUnitProperty))
        End Get
        Set(value As Boolean)
            SetValue(UseDayTimeUnitProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Specify the value indicating if should be showed only working days
    ''' </summary>
    Public Property ShowOnlyWorkingDays As Boolean
        Get
            Return CBool(GetValue(ShowOnlyWorkingDaysProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowOnlyWorkingDaysProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Specify the value indicating if days should be grouped in weeks
    ''' </summary>
    Public Property GroupDaysInWeeks As Boolean
        Get
            Return CBool(GetValue(GroupDaysInWeeksProperty))
        End Get
        Set(value As Boolean)
            SetValue(GroupDaysInWeeksProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Specify the <see cref="HourSubdivision"/> value
    ''' </summary>
    Public Property HourSubdivision As HourSubdivision
        Get
            Return CType(GetValue(HourSubdivisionProperty), HourSubdivision)
        End Get
        Set(value As HourSubdivision)
            SetValue(HourSubdivisionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Specify the <see cref="DaySubdivision"/> value
    ''' </summary>
    Public Property DaySubdivision As DaySubdivision
        Get
            Return CType(GetValue(DaySubdivisionProperty), DaySubdivision)
        End Get
        Set(value As DaySubdivision)
            SetValue(DaySubdivisionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Specify the column width 
    ''' </summary>
    Public Property ColumnWidth As Double
        Get
            Return CDbl(GetValue(ColumnWidthProperty))
        End Get
        Set(value As Double)
            SetValue(ColumnWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Specify the first day of the week
    ''' </summary>
    Public Property WeekStartsAt As DayOfWeek
        Get
            Return CType(GetValue(WeekStartsAtProperty), DayOfWeek)
        End Get
        Set(value As DayOfWeek)
            SetValue(WeekStartsAtProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Specify the width of a DaySubdivision
    ''' </summary>
    Public ReadOnly Property DaySubdivisionWidth As Double
        Get
            Return CDbl(GetValue(DaySubdivisionWidthProperty))
        End Get
    End Property

    ''' <summary>
    ''' Specify the width of a HourSubdivision
    ''' </summary>
    Public ReadOnly Property HourSubdivisionWidth As Double
        Get
            Return CDbl(GetValue(HourSubdivisionWidthProperty))
        End Get
    End Property

    ''' <summary>
    ''' Specify the time unit of a HourSubdivision
    ''' </summary>
    Public ReadOnly Property HourSubdivisionTimeUnit As TimeSpan
        Get
            Dim _hourSubdivisionTimeUnit = GetValue(HourSubdivisionTimeUnitProperty)
            If _hourSubdivisionTimeUnit Is Nothing Then
                Return TimeSpan.Zero
            Else
                Return DirectCast(_hourSubdivisionTimeUnit, TimeSpan)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Specify the time unit of a DaySubdivision
    ''' </summary>
    Public ReadOnly Property DaySubdivisionTimeUnit As TimeSpan
        Get
            Dim _daySubdivisionTimeUnit = GetValue(DaySubdivisionTimeUnitProperty)
            If _daySubdivisionTimeUnit Is Nothing Then
                Return TimeSpan.Zero
            Else
                Return DirectCast(_daySubdivisionTimeUnit, TimeSpan)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Specify the IEnumerable of headers
    ''' </summary>
    Public ReadOnly Property Headers As IEnumerable
        Get
            Return DirectCast(GetValue(HeadersProperty), IEnumerable)
        End Get
    End Property

    ''' <summary>
    ''' Specify the <see cref="FontInfo"/> value
    ''' </summary>
    Public Property FontInfo As FontInfo
        Get
            Return DirectCast(GetValue(FontInfoProperty), FontInfo)
        End Get
        Set(value As FontInfo)
            SetValue(FontInfoProperty, value)
        End Set
    End Property

End Class
