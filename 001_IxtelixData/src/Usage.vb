''' <summary>
''' Implicit values run from Editable = 0 to Hidden = 3, so an unset Usage reads as Editable.
''' </summary>
Public Enum Usage
    Editable
    [ReadOnly]
    Required
    Hidden
    ''' <summary>
    ''' The names the entity models use (their field use edit, view, mand or hidden); each one
    ''' stands for one of the four values above.
    ''' </summary>
    Edit = Editable
    Normal = Editable
    Data = Editable
    None = Editable
    View = [ReadOnly]
    ViewOnly = [ReadOnly]
    Unique = [ReadOnly]
    Info = [ReadOnly]
    Mandatory = Required
    [System] = Hidden
    Key = Hidden
    Keyinvisible = Hidden
    Baselist = Hidden
End Enum
