''' <summary>
''' Four named values, with Empty first and therefore the default.
''' </summary>
Public Enum ApiValues
    Empty
    Test_Basis
    Test_mori
    Test_denissov
End Enum
