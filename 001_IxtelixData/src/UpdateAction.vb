' Lists the three update kinds: Save, Cancel and Delete.
#Region "Enums"

Public Enum UpdateAction
    Save
    Cancel
    Delete
End Enum

#End Region
