''' <summary>
''' Values of ReportTree.NodeSecurity: 1 = internal (standard reports, read-only for users),
''' 2 = editable (user reports).
''' </summary>
Public Enum ReportTreeNodeSecurity
    UserReadOnly = 1
    UserEditable = 2
End Enum
