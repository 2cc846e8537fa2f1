''' <summary>
''' Nothing here requires ToDate to follow FromDate.
''' </summary>
Public Interface ISchedulableEvent
    ReadOnly Property FromDate As DateTime
    ReadOnly Property ToDate As DateTime

    'used to show on a tooltip
    ReadOnly Property DisplayText As String
End Interface
