''' <summary>
''' Read view of one report tree node, identified by a Guid key, with its level and its root, report
''' and favourite flags.
''' </summary>
Public Interface IReportTreeNode
    ReadOnly Property Key As Guid
    Property DisplayName As String
    Property TreeType As ReportTreeType
    ReadOnly Property Level As Integer
    ReadOnly Property IsRoot As Boolean
    ReadOnly Property IsReport As Boolean
    ReadOnly Property IsFavorite As Boolean

End Interface
