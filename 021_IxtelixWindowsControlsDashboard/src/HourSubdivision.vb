''' <summary>
''' Choices for subdividing an hour; the values 1, 2 and 4 match a whole hour, halves and quarters.
''' </summary>
Public Enum HourSubdivision
    None = 1
    Half = 2
    Quarter = 4
End Enum
