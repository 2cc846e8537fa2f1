''' <summary>
''' Parameter input kinds with implicit values from None = 0 to ChkDatepicker = 10, so reordering
''' renumbers them.
''' </summary>
Public Enum ParType
    None
    Variable
    ManualComboBox
    TableComboBox
    Textbox
    Datepicker
    Checkbox
    ChkManualComboBox
    ChkTableComboBox
    ChkTextbox
    ChkDatepicker
End Enum
