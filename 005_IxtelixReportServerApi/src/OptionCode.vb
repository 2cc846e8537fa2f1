''' <summary>
''' Option codes with explicit values, from None = 0 up to Variables = 6.
''' </summary>
Public Enum OptionCode
    None = 0
    All = 1
    Group = 2
    Report = 3
    DefaultReports = 4
    UserReports = 5
    Variables = 6
End Enum
