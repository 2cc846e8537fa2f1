''' <summary>
''' Report tree node kinds: default tree, user tree or group, numbered 0 to 2.
''' </summary>
Public Enum ReportTreeType
    DefaultTree = 0
    UserTree = 1
    Group = 2
End Enum
