' Lets the user generate source code from the ParameterTypes object set as this control's
' DataContext and write it into a folder they pick. Clicking the button first checks for unsaved
' edits and refuses with a warning if there are any. Otherwise it opens a folder picker, remembers
' the chosen folder in ControlSettings for the next time, and calls
' SourceCodeGeneration.GenerateSourceCode. Any exception along this path is shown as an error
' message.
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Tools

Class RptCreateSourceCodeControl

    Public Sub New()
        ' This call is required by the designer.
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Gives Nothing when the DataContext is unset or of another type, and the click handler then
    ''' does nothing.
    ''' </summary>
    Private ReadOnly Property ParameterTypes As ParameterTypes
        Get
            Return TryCast(Me.DataContext, ParameterTypes)
        End Get
    End Property

    Private Sub cmdSourceCode_Click(sender As Object, e As RoutedEventArgs) Handles cmdSourceCode.Click
        If Me.ParameterTypes Is Nothing Then Exit Sub

        ' No folder dialog opens while edits are unsaved; the user has to save first.
        If Me.ParameterTypes.HasChanges Then
            MessageBox.Show(RptSrvUIStrings.MsgTxtHaveToSaveChanges, UIHelper.GetWindowTitle(Me),
                               MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            Try
                Using fbd = New Microsoft.WindowsAPICodePack.Dialogs.CommonOpenFileDialog()
                    fbd.Title = RptSrvUIStrings.WinTitleChoosePathToSaveFile
                    fbd.EnsureFileExists = False
                    fbd.EnsurePathExists = True
                    fbd.IsFolderPicker = True

                    ' Falls back to My Documents when the stored path is blank or the folder no
                    ' longer exists.
                    If Not String.IsNullOrWhiteSpace(ControlSettings.Default.LastSrcCodePath) AndAlso
                            IO.Directory.Exists(ControlSettings.Default.LastSrcCodePath) Then
                        fbd.InitialDirectory = ControlSettings.Default.LastSrcCodePath
                    Else
                        fbd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                    End If

                    ' With IsFolderPicker set, FileName holds the chosen folder. It is stored
                    ' before generation runs, so the folder is remembered even if generation
                    ' fails.
                    If fbd.ShowDialog(UIHelper.GetWindow(Me)) = Microsoft.WindowsAPICodePack.Dialogs.CommonFileDialogResult.Ok Then
                        'save last path
                        ControlSettings.Default.LastSrcCodePath = fbd.FileName
                        ControlSettings.Default.Save()

                        ' The success message appears only when GenerateSourceCode returns True; a
                        ' False result shows nothing.
                        If SourceCodeGeneration.GenerateSourceCode(Me.ParameterTypes, "RptVariables", fbd.FileName) Then
                            MessageBox.Show(RptSrvUIStrings.MsgTxtSourceCodeFileSaved, UIHelper.GetWindowTitle(Me),
                                           MessageBoxButton.OK, MessageBoxImage.Asterisk)
                        End If
                    End If
                End Using
            Catch ex As Exception
                ' Catches exceptions from the dialog, from saving the settings and from generation
                ' alike.
                MessageBox.Show(String.Format("{0} {1}{2}", RptSrvUIStrings.ErrorFileWasNotSaved, vbNewLine, ex.Message), UIHelper.GetWindowTitle(Me),
                                            MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try
        End If
    End Sub

End Class
