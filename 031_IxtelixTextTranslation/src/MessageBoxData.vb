' Holds the text, caption, buttons and icon for one message box.
Imports System.Windows.Forms

Friend Structure MessageBoxData
  Public text As String
  Public caption As String
  Public buttons As MessageBoxButtons
  Public icon As MessageBoxIcon
End Structure
