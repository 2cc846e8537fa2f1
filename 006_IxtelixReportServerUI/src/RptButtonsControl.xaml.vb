' Builds a row of report buttons and a report combo box for whichever window hosts this control,
' using the ReportServerManager found in the DataContext. The placeholder is cleared and refilled
' by FillRptControl in three cases: on Loaded, on a DataContext change once the control is loaded,
' and on the manager's RptButtonsChanged event. A report belongs to the window when its WindowId
' equals the host window type's namespace-qualified name. Clicking a button or picking a combo
' entry passes the chosen Report to OpenReport.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.Core
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.Windows.Tools

Public Class RptButtonsControl

    ''' <summary>
    ''' Declared WithEvents so RptButtonsChanged is handled for whatever manager is assigned. It is
    ''' reset to Nothing on a DataContext change so the getter reads the new manager.
    ''' </summary>
    Private WithEvents _RptManager As ReportServerManager

    Public Sub New()

        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Private ReadOnly Property RptManager As ReportServerManager
        Get
            ' Resolved lazily on first access. If DataContext is not a ReportServerManager it
            ' stays Nothing, and the next access tries again.
            If _RptManager Is Nothing Then _RptManager = TryCast(DataContext, ReportServerManager)
            Return _RptManager
        End Get
    End Property

    ''' <summary>
    ''' Create buttons for Rpt functions in the particular window
    ''' </summary>
    Private Sub FillRptControl()

        ' Without a manager or a non-blank connection string nothing is added, so the placeholder
        ' stays empty after the caller's Clear.
        If RptManager IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(RptManager.ConnectionString) Then

            'find the window this usercontrol is hosted in...
            'and use the windownamespace, to add all reports corresponding for it.

            Dim hostWindow As Window = UIHelper.GetWindow(Me)

            If hostWindow IsNot Nothing Then
                ' For example, a window class Orders in namespace App.Sales gives
                ' "App.Sales.Orders", which must match Report.WindowId exactly.
                Dim WindowId As String = hostWindow.GetType.Namespace & "." & hostWindow.GetType().Name

                'Add Buttons with icons
                AddButtons(WindowId)

                'Add Combobox for more specific reporting
                AddComboBox(WindowId)
            End If
        End If
    End Sub


    Private Sub _RptManager_RptButtonsChanged(sender As Object, e As EventArgs) Handles _RptManager.RptButtonsChanged

        btnPlaceHolder.Children.Clear()
        FillRptControl()

    End Sub

    Private Sub AddButtons(winId As String)
        ' Only this window's reports are used, in ascending BtnNr order. Each button keeps its
        ' Report in Tag so Btn_Click can open it.
        Dim rptWinBtns = (From itm As Report In RptManager.WindowReportsForBtn Where itm.WindowId = winId).OrderBy(Function(itm) itm.BtnNr).ToList()

        For Each rpt In rptWinBtns

            Dim btn As New ImageButton With {.Content = GetBtnText(rpt)}
            btn.SetResourceReference(FrameworkElement.StyleProperty, "AtImageButtonStyle")
            btn.SetResourceReference(ImageButton.ImgPathProperty, "DetailsSymbol")
            btn.Tag = rpt
            AddHandler btn.Click, AddressOf Btn_Click

            btnPlaceHolder.Children.Add(btn)
        Next

    End Sub

    Private Function GetBtnText(rpt As Report) As String
        Dim retValue As String

        ' A blank BtnText falls back to DisplayName.
        Dim rptText As String = If(String.IsNullOrWhiteSpace(rpt.BtnText), rpt.DisplayName, rpt.BtnText)

        'Max Nr of characters
        Dim maxNrOfCharacters = 19
        'Wrap Text, nessecary for long rptText
        If rptText.Length > maxNrOfCharacters Then 'check that the datafield 'Description' is not to long, it could colide with the details button within the cell
            ' Text longer than 19 characters keeps its first 19 plus "...", so a 25-character name
            ' becomes 22 characters.
            retValue = rptText.Substring(0, maxNrOfCharacters) & "..." 'replace with shortened...
        Else
            retValue = rptText
        End If

        Return retValue

    End Function


    Private Sub AddComboBox(winId As String)

        ' Combo reports are filtered and ordered the same way as the buttons, but come from
        ' WindowReportsForCbo.
        Dim rptWinCbo = (From itm As Report In RptManager.WindowReportsForCbo Where itm.WindowId = winId).OrderBy(Function(itm) itm.BtnNr).ToList()

        If rptWinCbo.Count > 0 Then
            Dim lst As New CboItems(rptWinCbo.ToList, Nothing, RptSrvUIStrings.TxtShowReport)

            cboReports.ItemsSource = lst
            cboReports.SelectedIndex = 0
            cboReports.Visibility = Visibility.Visible
        Else
            ' The combo is hidden when the window has no combo reports.
            cboReports.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Open a Report with Subreport in new window
    ''' </summary>
    ''' <param name="report"></param>
    Private Sub OpenReport(report As Report)

        If report IsNot Nothing Then
            UIServices.SetBusyState()

            ' A report file is displayed directly. Otherwise ReportPath is handed to the operating
            ' system shell through Process.Start.
            If report.IsReportFile Then

                ReportExtensions.DirectDisplayReport(report)

            Else 'Open Report builder and open report

                System.Diagnostics.Process.Start(report.ReportPath)

            End If

        End If

    End Sub

#Region " Event Procedures "

    Private Sub RptButtonsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Skipped in the designer, where no manager is available.
        If Not DesignerProperties.GetIsInDesignMode(Me) Then

            btnPlaceHolder.Children.Clear()
            FillRptControl()
        End If

    End Sub

    Private Sub RptButtonsControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Reassigning the same object does nothing. Before Loaded, the rebuild is left to the
        ' Loaded handler.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            _RptManager = Nothing
            If IsLoaded AndAlso Not DesignerProperties.GetIsInDesignMode(Me) Then
                btnPlaceHolder.Children.Clear()
                FillRptControl()
            End If
        End If
    End Sub

    Private Sub Btn_Click(sender As Object, e As RoutedEventArgs)

        Dim btn As Button = TryCast(sender, Button)
        If btn IsNot Nothing Then
            OpenReport(TryCast(btn.Tag, Report))
        End If

    End Sub

    Private Sub CboReports_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboReports.SelectionChanged
        If cboReports.SelectedValue IsNot Nothing Then
            OpenReport(TryCast(cboReports.SelectedValue, Report))
            ' Resetting to the first entry lets the same report be chosen again later.
            cboReports.SelectedIndex = 0
        End If
    End Sub

#End Region

End Class
