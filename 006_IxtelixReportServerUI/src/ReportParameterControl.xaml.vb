' A WPF control that collects values for a report's parameters and then either displays, prints or
' exports the report, or launches an external program with those values on its command line. When
' the DataContext becomes a Report, it builds one label/input row per parameter from the map
' returned by Report.Parameters.GetParamControls, and shows or hides the output-format and printer
' controls depending on IsExternalCall. The Show and Print buttons save the report first and then
' route to ExecuteExternalCall or DisplayPrintExport. Both paths validate every parameter control,
' disable the control behind a wait cursor, and restore its state in Finally. paramControlMap is
' the shared state: it is rebuilt on each DataContext change and read by both paths.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Ixtelix.Data
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Tools
Imports CrystalDecisions.Shared
Imports Microsoft.WindowsAPICodePack.Dialogs

Friend Class ReportParameterControl

    ''' <summary>
    ''' Keyed by parameter name, since ExecuteExternalCall looks up input values by ParName. The
    ''' whole dictionary is replaced on each DataContext change, so no reference to an older map
    ''' stays current.
    ''' </summary>
    Private paramControlMap As New Dictionary(Of String, ParamControls)

    ''' <summary>
    ''' Set to True only in the Catch of the DataContextChanged handler, just before the hosting
    ''' window is closed; nothing here resets it to False.
    ''' </summary>
    Friend Property HasInitError As Boolean = False

    ''' <summary>
    ''' Is Nothing whenever the DataContext is not a Report, which is why each handler checks it
    ''' first.
    ''' </summary>
    Private ReadOnly Property Report() As Report
        Get
            Return TryCast(DataContext, Report)
        End Get
    End Property

    Public Sub New()
        ' The theme is applied before InitializeComponent loads the XAML.
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Checks that the program file exists and that every parameter control validates, stopping at
    ''' the first failure. It then fills the placeholders in the ExternalCMDLine template, starts
    ''' the program and blocks until it exits. Exit code 0 is reported as success; any other code is
    ''' reported as an error.
    ''' </summary>
    Private Sub ExecuteExternalCall()
        If Report Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(Report.ExportOpenWith) Then
            MessageBox.Show("The path to the external program is missing.", UIHelper.GetWindowTitle(Me), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        If (Not File.Exists(Report.ExportOpenWith)) Then
            MessageBox.Show($"The program couldn't be found in the path: {Report.ExportOpenWith}", UIHelper.GetWindowTitle(Me), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        For Each paramControl As KeyValuePair(Of String, ParamControls) In paramControlMap
            If Not paramControl.Value.Validate() Then Exit Sub
        Next
        ' The previous cursor is kept so Finally can restore it even when the call throws.
        Dim currentCurser As Cursor = Nothing
        Try
            UIHelper.SetWaitCursor()
            IsEnabled = False
            currentCurser = Cursor
            Cursor = Cursors.Wait
            System.Threading.Thread.Sleep(25)
            Dim cmdLine As String = ""
            If Not String.IsNullOrWhiteSpace(Report.ExternalCMDLine) Then
                cmdLine = Report.ExternalCMDLine
                ' These variables are updated before the parameter loop, so Variable-type
                ' parameters mapped to @Debug or @SingleDoc read the current values.
                Report.Manager.Variables.Update("@Debug", Report.Debuging)
                Report.Manager.Variables.Update("@SingleDoc", False)
                For Each p As Parameter In Report.Parameters
                    Dim val As Object
                    ' Variable parameters take their value from the manager's variables, looked up
                    ' by AppVarName; all other parameters take it from their input control, looked
                    ' up by ParName.
                    If p.ParameterType.ParType = ParType.Variable Then
                        val = Report.Manager.Variables(p.ParameterType.AppVarName)
                    Else
                        val = paramControlMap(p.ParName).GetValue()
                    End If
                    Dim placeHolder As String = "{" & p.ParName & "}"
                    Dim argument As String = QuoteArgument(val.ToString())
                    ' The quoted form is replaced first so the argument is not quoted twice. For
                    ' example, the template -p "{Name}" with the value a b becomes -p "a b" and
                    ' not -p ""a b"". Any remaining bare {Name} is then replaced by the next line.
                    cmdLine = cmdLine.Replace("""" & placeHolder & """", argument)
                    cmdLine = cmdLine.Replace(placeHolder, argument)
                Next
            End If
            Dim externalProcess As Process = Process.Start(New ProcessStartInfo() With {
                .FileName = Report.ExportOpenWith,
                .Arguments = cmdLine,
                .UseShellExecute = True,
                .WindowStyle = ProcessWindowStyle.Normal
            })
            ' Waits on the UI thread, so the control stays disabled until the external program
            ' closes.
            externalProcess.WaitForExit()
            If externalProcess.ExitCode = 0 Then
                MessageBox.Show("The external process finsihed successfully.", UIHelper.GetWindowTitle(Me), MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show("Thre was an error in the external process.", UIHelper.GetWindowTitle(Me), MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            MessageBox.Show($"{ex.Message}{vbNewLine}StackTrace: {ex.StackTrace}", $"Error - {Report.DisplayName}", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Finally
            IsEnabled = True
            Cursor = currentCurser
            UIHelper.RemoveWaitCursor()
        End Try
    End Sub

    ''' <summary>
    ''' Quotes a value so that the Windows command-line parsing rules read it back as one argument.
    ''' A non-empty value with no whitespace or quote is returned unchanged; an empty value becomes
    ''' "". Backslashes are only counted until the next character shows how they must be written.
    ''' </summary>
    Private Shared Function QuoteArgument(value As String) As String
        If value.Length > 0 AndAlso value.IndexOfAny({" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr, ControlChars.VerticalTab, """"c}) < 0 Then
            Return value
        End If
        Dim sb As New System.Text.StringBuilder("""")
        Dim backslashes As Integer = 0
        For Each c As Char In value
            If c = "\"c Then
                backslashes += 1
            ElseIf c = """"c Then
                ' Backslashes before a quote are doubled, and one more escapes the quote itself.
                ' For example, say "hi" becomes "say \"hi\"".
                sb.Append("\"c, backslashes * 2 + 1)
                sb.Append(c)
                backslashes = 0
            Else
                sb.Append("\"c, backslashes)
                sb.Append(c)
                backslashes = 0
            End If
        Next
        ' Trailing backslashes are doubled so they do not escape the closing quote. For example,
        ' C:\My Dir\ becomes "C:\My Dir\\".
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Checks the report file, validates every parameter control and, for a custom export, checks
    ''' the target folder. It then maps the checked option to an ExportTo value and passes it to
    ''' Report.DisplayReport together with the parameter map and directPrint.
    ''' </summary>
    Private Sub DisplayPrintExport(directPrint As Boolean)
        If Report Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(Report.ReportPath) Then
            MessageBox.Show(RptSrvUIStrings.MsgRepFilesPathIsEmpty, UIHelper.GetWindowTitle(Me), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        ElseIf (Not File.Exists(Report.ReportPath)) Then
            MessageBox.Show(String.Format(RptSrvUIStrings.MsgRepFilesPathNotExists, Report.ReportPath), UIHelper.GetWindowTitle(Me), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        For Each paramControl As KeyValuePair(Of String, ParamControls) In paramControlMap
            If Not paramControl.Value.Validate() Then Exit Sub
        Next
        ' A custom export needs an existing folder; the focus moves to the path box so the user
        ' can correct it.
        If optCustom.IsChecked.GetValueOrDefault() Then
            If String.IsNullOrWhiteSpace(Report.ExportSettings.ExportPath) Then
                MessageBox.Show(RptSrvUIStrings.MsgTxtLocationNotFound, UIHelper.GetWindowTitle(Me), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                txtExportPath.Focus()
                Exit Sub
            ElseIf (Not Directory.Exists(Report.ExportSettings.ExportPath)) Then
                MessageBox.Show(String.Format(RptSrvUIStrings.MsgTxtSpecifiedLocationNotFound, Report.ExportSettings.ExportPath), UIHelper.GetWindowTitle(Me), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                txtExportPath.Focus()
                Exit Sub
            End If
        End If
        Dim currentCurser As Cursor = Nothing
        Try
            UIHelper.SetWaitCursor()
            IsEnabled = False
            currentCurser = Cursor
            Cursor = Cursors.Wait
            System.Threading.Thread.Sleep(25)
            ' If none of the export options below is checked, for example when Preview is
            ' selected, the choice stays ExportTo.None.
            Dim choice As ExportTo = ExportTo.None
            If optPdf.IsChecked.GetValueOrDefault() Then
                choice = ExportTo.PDF
            ElseIf optExcelData.IsChecked.GetValueOrDefault() Then
                choice = ExportTo.ExcelData
            ElseIf optExcelFormatted.IsChecked.GetValueOrDefault() Then
                choice = ExportTo.ExcelFormatted
            ElseIf optWord.IsChecked.GetValueOrDefault() Then
                choice = ExportTo.Word
            ElseIf optCustom.IsChecked.GetValueOrDefault() Then
                ' Converted by value, so each ExportFormat value must match the number of the
                ' intended ExportTo member.
                choice = CType(Report.ExportFormat, ExportTo)
            End If
            Report.DisplayReport(paramControlMap, choice, directPrint)
        Catch ex As Exception
            MessageBox.Show($"{ex.Message}{vbNewLine}StackTrace: {ex.StackTrace}", $"Error - {Report.DisplayName}", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Finally
            IsEnabled = True
            Cursor = currentCurser
            UIHelper.RemoveWaitCursor()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the parameter rows for the new report. Setting the same object again does nothing.
    ''' The grid and map are cleared before the Nothing check, so a non-Report DataContext leaves
    ''' the control empty.
    ''' </summary>
    Private Sub ReportParameterControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If Equals(e.OldValue, e.NewValue) Then
            Exit Sub
        End If
        DynamicGrid.Children.Clear()
        DynamicGrid.RowDefinitions.Clear()
        paramControlMap.Clear()
        If Report Is Nothing Then
            Exit Sub
        End If
        Try
            ' The sort is set before GetParamControls builds the map; rows are then added in the
            ' order the map enumerates its entries.
            Report.Parameters.Sort = "ParSort"
            paramControlMap = Report.Parameters.GetParamControls(Me)
            Dim r As Integer = 0
            For Each kvp As KeyValuePair(Of String, ParamControls) In paramControlMap
                ' Each parameter gets one auto-height row, with its label in column 0 and its
                ' input in column 1; r is the row index.
                Dim rowDefinition As New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Auto)}
                DynamicGrid.RowDefinitions.Add(rowDefinition)
                Grid.SetRow(kvp.Value.LabelControl, r)
                Grid.SetColumn(kvp.Value.LabelControl, 0)
                Grid.SetRow(kvp.Value.InputControl, r)
                Grid.SetColumn(kvp.Value.InputControl, 1)
                DynamicGrid.Children.Add(kvp.Value.LabelControl)
                DynamicGrid.Children.Add(kvp.Value.InputControl)
                r += 1
            Next
            If Not Report.IsExternalCall Then
                ' Shown again after an external-call report collapsed them in this control.
                grpOutputFormat.Visibility = Visibility.Visible
                txbPrinter.Visibility = Visibility.Visible
                txbCurrentPrinter.Visibility = Visibility.Visible
                cmdPrint.Visibility = Visibility.Visible
                ' ExportAllowed decides whether the custom export option is offered. When it is,
                ' that option is preselected; otherwise Preview is preselected.
                If Report.ExportAllowed Then
                    optCustom.IsEnabled = True
                    optCustom.Visibility = Visibility.Visible
                    grdUserdefinied.Visibility = Visibility.Visible
                    optCustom.IsChecked = True
                Else
                    optCustom.IsEnabled = False
                    optCustom.Visibility = Visibility.Collapsed
                    grdUserdefinied.Visibility = Visibility.Collapsed
                    optPreview.IsChecked = True
                End If
            Else
                ' For external-call reports, Show runs the external program, so the output-format
                ' and printer controls are hidden and both options are cleared.
                optCustom.IsChecked = False
                optPreview.IsChecked = False
                grpOutputFormat.Visibility = Visibility.Collapsed
                txbPrinter.Visibility = Visibility.Collapsed
                txbCurrentPrinter.Visibility = Visibility.Collapsed
                cmdPrint.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            ' The message combines the report's relation error texts with the exception message.
            ' The window is then closed; the ?. skips this when no window hosts the control.
            MessageBox.Show("Fehler in der Berichtsdefinition, Bericht kann nicht geöffnet werden. Es ist folgender Fehler aufgetreten:" & vbNewLine & vbNewLine & Report.GetRelErrorMsgs().CreateErrorText() & vbNewLine & vbNewLine & ex.Message, $"Error - {Report.DisplayName}", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            HasInitError = True
            UIHelper.GetWindow(Me)?.Close()
        End Try
    End Sub

    Private Sub cmdPrint_Click(sender As Object, e As RoutedEventArgs) Handles cmdPrint.Click
        If Report Is Nothing Then Exit Sub
        ' The report is saved before printing; Save's result is ignored, so printing goes ahead
        ' either way.
        Report.Save(False)
        DisplayPrintExport(True)
    End Sub

    Private Sub cmdShow_Click(sender As Object, e As RoutedEventArgs) Handles cmdShow.Click
        If Report Is Nothing Then Exit Sub
        Report.Save(False)
        ' External-call reports start the external program; all other reports are displayed or
        ' exported.
        If Report.IsExternalCall Then
            ExecuteExternalCall()
        Else
            DisplayPrintExport(False)
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        UIHelper.GetWindow(Me).Close()
    End Sub

    Private Sub cboExportFormat_Loaded(sender As Object, e As RoutedEventArgs) Handles cboExportFormat.Loaded
        ' Filled on Loaded rather than in the constructor.
        cboExportFormat.ItemsSource = HardCodedLists.CrExportFormats
    End Sub

    Private Sub cboCodePage_Loaded(sender As Object, e As RoutedEventArgs) Handles cboCodePage.Loaded
        cboCodePage.ItemsSource = HardCodedLists.CrCodePages
    End Sub

    Private Sub cmdSelectPath_Click(sender As Object, e As RoutedEventArgs) Handles cmdSelectPath.Click
        If Report Is Nothing Then Exit Sub
        ' The folder picker opens in the report's export path if that folder exists, otherwise in
        ' the last folder chosen, otherwise in the user's Documents folder.
        Using frmSelectLocation As New CommonOpenFileDialog() With {.Title = RptSrvUIStrings.WinTitleSelectLocationForExport, .EnsureFileExists = False, .EnsurePathExists = True, .IsFolderPicker = True}
            If (Not String.IsNullOrWhiteSpace(Report.ExportSettings.ExportPath)) AndAlso Directory.Exists(Report.ExportSettings.ExportPath) Then
                frmSelectLocation.InitialDirectory = Report.ExportSettings.ExportPath
            ElseIf (Not String.IsNullOrWhiteSpace(ControlSettings.Default.LastSelectedExportPath)) AndAlso Directory.Exists(ControlSettings.Default.LastSelectedExportPath) Then
                frmSelectLocation.InitialDirectory = ControlSettings.Default.LastSelectedExportPath
            Else
                frmSelectLocation.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End If
            If frmSelectLocation.ShowDialog(UIHelper.GetWindow(Me)) = CommonFileDialogResult.Ok Then
                ' The chosen folder is stored both as the default for the next time and as the
                ' report's export path.
                ControlSettings.Default.LastSelectedExportPath = frmSelectLocation.FileName
                ControlSettings.Default.Save()
                Report.ExportSettings.ExportPath = frmSelectLocation.FileName
            End If
        End Using
    End Sub

    Private Sub SaveCustReportSettings(sender As Object, e As RoutedEventArgs)
        ' The confirmation is shown only when Save returns True; nothing is shown when it returns
        ' False.
        If Report.Save(False) Then
            MessageBox.Show("Einstellungen wurden erfolgreich gespeichert.", UIHelper.GetWindowTitle(Me), MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

End Class
