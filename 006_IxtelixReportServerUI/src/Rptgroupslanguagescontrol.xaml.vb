' Code-behind for a panel whose Save, Cancel and Close buttons act on the ReportTrees of the
' ReportServerManager found in DataContext.
Imports Ixtelix.ReportServer.Api
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.Data

Partial Public Class RptGroupsLanguagesControl
    Private _rptMngr As ReportServerManager

    Public Sub New()
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Cached after the first successful read; while DataContext is not a ReportServerManager it
    ''' returns Nothing and tries again on the next read.
    ''' </summary>
    Public ReadOnly Property RptMngr As ReportServerManager
        Get
            If _rptMngr Is Nothing Then
                _rptMngr = TryCast(Me.DataContext, ReportServerManager)
            End If
            Return _rptMngr
        End Get
    End Property
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        RptMngr.ReportTrees.Cancel()

    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        RptMngr.ReportTrees.Save(False)

    End Sub

    ''' <summary>
    ''' With unsaved changes, Yes saves and closes, No discards and closes, and Cancel keeps the
    ''' window open; with no changes the window closes at once.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        If RptMngr.ReportTrees.HasChanges Then
            Select Case MessageBox.Show(RptSrvUIStrings.MsgQstnSaveChanges, UIHelper.GetWindowTitle(Me), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                Case MessageBoxResult.Yes
                    RptMngr.ReportTrees.Save(False)
                    UIHelper.GetWindow(Me).Close()
                Case MessageBoxResult.No
                    RptMngr.ReportTrees.Cancel()
                    UIHelper.GetWindow(Me).Close()
            End Select
        Else
            UIHelper.GetWindow(Me).Close()
        End If

    End Sub
End Class
