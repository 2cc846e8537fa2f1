' A stand-in for the Windows API Code Pack's CommonOpenFileDialog (Microsoft.WindowsAPICodePack.Shell),
' which is not to be had here. It holds only the members that 006 uses and shows the Windows Forms
' folder or file dialog in its place.

Imports System.Windows.Forms

Namespace Microsoft.WindowsAPICodePack.Dialogs

    Public Enum CommonFileDialogResult
        None = 0
        Ok = 1
        Cancel = 2
    End Enum

    Public Class CommonOpenFileDialog
        Implements IDisposable

        Public Property Title As String
        Public Property InitialDirectory As String
        Public Property EnsureFileExists As Boolean
        Public Property EnsurePathExists As Boolean
        Public Property IsFolderPicker As Boolean
        Public Property FileName As String

        ''' <summary>
        ''' The owner window is not used: the dialog is application-modal.
        ''' </summary>
        Public Function ShowDialog(ownerWindow As System.Windows.Window) As CommonFileDialogResult
            If IsFolderPicker Then
                Using dlg As New FolderBrowserDialog With {.Description = Title, .SelectedPath = InitialDirectory}
                    If dlg.ShowDialog() <> DialogResult.OK Then Return CommonFileDialogResult.Cancel
                    FileName = dlg.SelectedPath
                End Using
            Else
                Using dlg As New OpenFileDialog With {.Title = Title, .InitialDirectory = InitialDirectory,
                                                      .CheckFileExists = EnsureFileExists, .CheckPathExists = EnsurePathExists}
                    If dlg.ShowDialog() <> DialogResult.OK Then Return CommonFileDialogResult.Cancel
                    FileName = dlg.FileName
                End Using
            End If
            Return CommonFileDialogResult.Ok
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
