' Shows the text variables of the bound Report in the dgTextVars grid. After a Yes/No
' confirmation, it calls Report.UpdateTextVars while the window is disabled under a wait cursor.
' Grid settings go through WinStateSaver when the grid loads and unloads.
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Tools
Imports Ixtelix.ReportServer.Utility

''' <summary>
''' Interaction logic for ReportTextControl.xaml
''' </summary>
Friend Class ReportTextControl
    Inherits UserControl


    Public Sub New()
        ' Apply Theme
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

        InitializeComponent()
    End Sub

    Private ReadOnly Property Report() As Report
        Get
            ' CType returns Nothing for an unset DataContext but throws InvalidCastException if
            ' the DataContext holds any other type.
            Return CType(Me.DataContext, Report)
        End Get
    End Property

    Private Sub dgTextVars_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles dgTextVars.Unloaded
        WinStateSaver.Current.SetDataGridSettings(dgTextVars, False, Nothing)

    End Sub

    Private Sub dgTextVars_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles dgTextVars.Loaded
        WinStateSaver.Current.GetDataGridSettings(dgTextVars, False, Nothing)

    End Sub

    Private Sub cmdUpdateTexts_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdUpdateTexts.Click

        Dim resp As MessageBoxResult = MessageBox.Show(RptSrvUIStrings.MsgQstnWantUpdateTexts, UIHelper.GetWindowTitle(Me), MessageBoxButton.YesNo, MessageBoxImage.Question)
        If resp = MessageBoxResult.Yes Then
            ' Finally re-enables the window and removes the wait cursor whether or not
            ' UpdateTextVars succeeds.
            Try
                UIHelper.SetWaitCursor()
                UIHelper.GetWindow(Me).IsEnabled = False
                System.Threading.Thread.Sleep(25)

                Report.UpdateTextVars()
            Finally
                UIHelper.GetWindow(Me).IsEnabled = True
                UIHelper.RemoveWaitCursor()
            End Try
        End If


    End Sub


End Class
