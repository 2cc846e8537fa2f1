Imports System.Windows.Media

''' <summary>
''' The colour belongs to the group; single events carry no colour of their own.
''' </summary>
Public Interface ISchedulableGroup
    ReadOnly Property GroupColor As SolidColorBrush
    ReadOnly Property SchedulableEvents As IEnumerable(Of ISchedulableEvent)

    'used to show on a tooltip/listbox
    ReadOnly Property DisplayText As String
End Interface
