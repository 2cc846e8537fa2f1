' Dialog bound to an Api.Report through its DataContext that confirms where a copied report file
' will be written. OK checks whether that file already exists, then either closes with a result or
' returns focus to the name box. Saved window placement is restored on init and stored on closing.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows

''' <summary>
''' Interaction logic for ReportCopyInputNameWindow.xaml
''' </summary>
Public Class ReportCopyInputNameWindow

    Public Sub New()
        ' The theme is applied before InitializeComponent builds the XAML content.
        ThemeSelector.ApplyTheme(Me, Api.ReportServerManager.StyleTemplateNr)
        InitializeComponent()
    End Sub

    Private ReadOnly Property Report As Api.Report
        Get
            ' Nothing when the DataContext is not an Api.Report.
            Return TryCast(DataContext, Api.Report)
        End Get
    End Property

    Public Sub DoesReportExists(rptForPaste As Api.Report)
        If File.Exists(rptForPaste.ReportPath) Then
            Dim msg = String.Format(RptSrvUIStrings.MsgQstnOverwriteExistingReportFile, rptForPaste.ReportFileName)
            ' No is the default answer; Yes deletes the existing file and closes the dialog with
            ' True.
            Select Case MessageBox.Show(msg, RptSrvUIStrings.MsgTitleReportExists, MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.No)
                Case MessageBoxResult.Yes
                    File.Delete(Report.ReportPath)
                    DialogResult = True
                Case MessageBoxResult.No
                    ' Leaves the dialog open so another file name can be entered.
                    txtBoxRptFileName.Focus()
                Case MessageBoxResult.Cancel
                    DialogResult = False
            End Select
        Else
            ' No file exists at that path, so the dialog closes as accepted.
            DialogResult = True
        End If
    End Sub
    Private Sub BtnOk_Click(sender As Object, e As RoutedEventArgs)

        DoesReportExists(Report)
    End Sub
    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If WindowHelper.SpecialWindowIcon IsNot Nothing Then Icon = WindowHelper.SpecialWindowIcon
        Windows.Tools.WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Windows.Tools.WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub
End Class
