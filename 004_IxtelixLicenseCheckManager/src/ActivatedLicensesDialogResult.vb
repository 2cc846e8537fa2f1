''' <summary>
''' Names three outcomes a dialog can report: Save, Cancel and OpenNewLicense.
''' </summary>
Public Enum ActivatedLicensesDialogResult
    Save
    Cancel
    OpenNewLicense
End Enum
