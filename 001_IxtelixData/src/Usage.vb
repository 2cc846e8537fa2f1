''' <summary>
''' Implicit values run from Editable = 0 to Hidden = 3, so an unset Usage reads as Editable.
''' </summary>
Public Enum Usage
    Editable
    [ReadOnly]
    Required
    Hidden
End Enum
