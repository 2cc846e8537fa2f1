''' <summary>
''' Template choices with implicit values Classic = 0, Modern = 1, WindowsDefault = 2.
''' </summary>
Public Enum TemplateName
    Classic
    Modern
    WindowsDefault
End Enum
