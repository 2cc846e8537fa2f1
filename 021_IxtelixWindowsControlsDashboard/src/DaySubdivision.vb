''' <summary>
''' Choices for subdividing a day; the values 1, 2 and 4 match a whole day, halves and quarters.
''' </summary>
Public Enum DaySubdivision
    None = 1
    Half = 2
    Quarter = 4
End Enum
