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

End Class

''' <summary>
''' One cell of the header: the moment its slot starts. The visualizers take it as the selected
''' time when a cell is clicked.
''' </summary>
Public Class Header

    Private ReadOnly _headerTime As DateTime

    Public Sub New(headerTime As DateTime)
        _headerTime = headerTime
    End Sub

    Public ReadOnly Property HeaderTime As DateTime
        Get
            Return _headerTime
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return _headerTime.ToString("g")
    End Function

End Class
