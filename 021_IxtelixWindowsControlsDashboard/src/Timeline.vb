Imports System.Collections.ObjectModel
Imports System.Windows.Media

''' <summary>
''' One row of the dashboard: a group with its events, or the ungrouped line (Group Nothing) whose
''' events DashBoardControl.GroupEvents fills.
''' </summary>
Public Class Timeline

    Private ReadOnly _group As ISchedulableGroup
    Private ReadOnly _color As SolidColorBrush
    Private ReadOnly _events As ObservableCollection(Of ISchedulableEvent)
    Private ReadOnly _headers As New ObservableCollection(Of Header)

    ''' <summary>
    ''' A group's row shows the group's events in the group's colour.
    ''' </summary>
    Public Sub New(group As ISchedulableGroup)
        If group Is Nothing Then Throw New ArgumentNullException("group")
        _group = group
        _color = group.GroupColor
        _events = If(group.SchedulableEvents Is Nothing, New ObservableCollection(Of ISchedulableEvent), New ObservableCollection(Of ISchedulableEvent)(group.SchedulableEvents))
    End Sub

    ''' <summary>
    ''' The ungrouped line, in the given colour and with no events yet.
    ''' </summary>
    Public Sub New(color As SolidColorBrush)
        _color = color
        _events = New ObservableCollection(Of ISchedulableEvent)
    End Sub

    Public ReadOnly Property Group As ISchedulableGroup
        Get
            Return _group
        End Get
    End Property

    Public ReadOnly Property Color As SolidColorBrush
        Get
            Return _color
        End Get
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            Return If(_group Is Nothing, "", _group.DisplayText)
        End Get
    End Property

    Public ReadOnly Property Events As IEnumerable(Of ISchedulableEvent)
        Get
            Return _events
        End Get
    End Property

    ''' <summary>
    ''' The row's cells in the daily view: one per slot of the visualizer's headers, each holding
    ''' this row's events in its slot.
    ''' </summary>
    Public ReadOnly Property Headers As IEnumerable(Of Header)
        Get
            Return _headers
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the cells from the visualizer's headers and this row's events; no headers, no cells.
    ''' </summary>
    Friend Sub SetHeaders(headers As IEnumerable)
        _headers.Clear()
        If headers Is Nothing Then Return
        For Each cell As Header In Header.CellsFor(headers, _events)
            _headers.Add(cell)
        Next
    End Sub

End Class

''' <summary>
''' One cell of the header: the moment its slot starts. The visualizers take it as the selected
''' time when a cell is clicked.
''' </summary>
Public Class Header

    Private ReadOnly _headerTime As DateTime
    Private ReadOnly _items As IEnumerable(Of ISchedulableEvent)

    ''' <summary>
    ''' A cell of the header control itself, which holds no events.
    ''' </summary>
    Public Sub New(headerTime As DateTime)
        Me.New(headerTime, New ISchedulableEvent() {})
    End Sub

    ''' <summary>
    ''' A timeline's cell with the events in its slot.
    ''' </summary>
    Public Sub New(headerTime As DateTime, items As IEnumerable(Of ISchedulableEvent))
        _headerTime = headerTime
        _items = items
    End Sub

    Public ReadOnly Property HeaderTime As DateTime
        Get
            Return _headerTime
        End Get
    End Property

    Public ReadOnly Property Items As IEnumerable(Of ISchedulableEvent)
        Get
            Return _items
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return _headerTime.ToString("g")
    End Function

    ''' <summary>
    ''' One cell per header, with the events that overlap its slot or start in it. A slot runs
    ''' from its header's time to the next header's, as the header control lays them out; the
    ''' last one is as long as the slot before it.
    ''' </summary>
    Friend Shared Function CellsFor(headers As IEnumerable, events As IEnumerable(Of ISchedulableEvent)) As List(Of Header)
        Dim times As List(Of DateTime) = headers.Cast(Of Header).Select(Function(h) h.HeaderTime).ToList
        Dim cells As New List(Of Header)
        For i As Integer = 0 To times.Count - 1
            Dim slotStart As DateTime = times(i)
            Dim slotEnd As DateTime = If(i + 1 < times.Count, times(i + 1), If(i > 0, slotStart + (slotStart - times(i - 1)), slotStart))
            cells.Add(New Header(slotStart, events.Where(Function(ev) ev.FromDate < slotEnd AndAlso (ev.ToDate > slotStart OrElse ev.FromDate >= slotStart)).ToList))
        Next
        Return cells
    End Function

End Class
