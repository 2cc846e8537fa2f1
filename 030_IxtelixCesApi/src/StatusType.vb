''' <summary>
''' Outcome of a test step; Unknown is zero, the unset default.
''' </summary>
Public Enum StatusType
    [Unknown]
    Successfully = 1
    Failed = 9
End Enum
