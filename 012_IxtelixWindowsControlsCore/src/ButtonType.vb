''' <summary>
''' The buttons of the EditButtonsControl.
''' </summary>
Public Enum ButtonType
  [New]
  Cancel
  Delete
  Save
  Close
End Enum

''' <summary>
''' The buttons of the DataNavigationControl.
''' </summary>
Public Enum NavButtonType
  Refresh
  First
  Previous
  [Next]
  Last
End Enum

''' <summary>
''' What happened to the data, for EditButtonsControl.ManageButtonsActivity.
''' </summary>
Public Enum DataAction
  NewItem
  DataChanged
  Cancel
  Delete
  Save
  SomethingSelected
  NothingSelected
End Enum
