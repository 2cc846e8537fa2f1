' Takes a report from its parameter values to finished output. The public entry points open a
' Crystal ReportDocument through CrReportHelper. They fill its parameters from the manager's
' application variables, from the user's parameter controls, or from fixed values in the direct
' path. The private DisplayReport then writes the report's text variables into the formula fields
' and does one of three things: exports to a file, prints after a printer dialog, or hands the
' document to a ReportDisplayWindow that keeps it alive. Parameter windows are tracked per report
' key in the shared openReports dictionary, which OpenParameterWindow, CloseParameterWindow,
' CloseWindows and Win_Closed keep in step.
Imports System.Collections.ObjectModel
Imports System.IO
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.ReportServer.Utility

Imports Ixtelix.Windows.Tools
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.Win32
Imports System.Linq
Imports Ixtelix.ReportServer.Dal
Imports System.Windows
Imports System.Windows.Forms.Integration
Imports Ixtelix.Core

Module ReportExtensions

    ' --------------------------------------------------------------------------
    ' Private Fields
    ' --------------------------------------------------------------------------
    Private openReports As New Dictionary(Of Guid, ReportParameterWindow)()

#Region "Public Functions"
    ' --------------------------------------------------------------------------
    ' Public Functions
    ' --------------------------------------------------------------------------
    <System.Runtime.CompilerServices.Extension>
    Public Sub DirectDisplayReport(report As Report)

        ' Runs the report without asking the user for values. The two manager variables are
        ' updated before the document is opened, so they are already set when parameters are
        ' filled. Any exception in this method ends in a message box instead of reaching the
        ' caller.
        Try

            ' Set Debug Variable
            report.Manager.Variables.Update("@Debug", report.Debuging)
            ' Set SingleDoc Variable
            report.Manager.Variables.Update("@SingleDoc", True)
            ' Open the report      
            Dim tmpRep As ReportDocument = CrReportHelper.OpenReport(report.ReportPath, ReportServerDataSet.GetInstance.RepDataProviderName, ReportServerDataSet.GetInstance.RepDataConnectionString)
            ' Set the report parameters

            For Each param As Parameter In report.Parameters
                ' Parameters defined on the Report but not present in the Crystal document are
                ' skipped without notice.
                If tmpRep.IsParameterExists(param.ParName, True) Then

                    Dim rParam = tmpRep.GetParameterFieldByName(param.ParName)

                    If Not rParam Is Nothing Then

                        Dim parValueTemp As Object

                        Dim parValue As Object = Nothing

                        ' Variable-type parameters take the current application variable named by
                        ' AppVarName. Every other parameter gets a fixed value chosen by its
                        ' Crystal value kind, because this path has no user input:
                        ' Integer.MaxValue for number and currency, the date 1/1/2222 for date and
                        ' time kinds, False for booleans, and the string ATNOVALUE for everything
                        ' else.
                        Select Case param.ParameterType.ParType
                            Case ParType.Variable
                                parValueTemp = report.Manager.Variables.Item(param.ParameterType.AppVarName)
                            Case Else
                                Select Case param.ParCrType
                                    Case ParameterValueKind.NumberParameter, ParameterValueKind.CurrencyParameter
                                        parValueTemp = Integer.MaxValue
                                    Case ParameterValueKind.DateParameter, ParameterValueKind.DateTimeParameter, ParameterValueKind.TimeParameter
                                        parValueTemp = #1/1/2222#
                                    Case ParameterValueKind.BooleanParameter
                                        parValueTemp = False
                                    Case Else
                                        parValueTemp = "ATNOVALUE"
                                End Select
                        End Select

                        ' TryParseToParamType converts the value to the type the Crystal field
                        ' expects. If conversion fails, the raw value is passed on unchanged, and
                        ' any rejection by SetParameterValue lands in the Catch below.
                        If Not CInt(rParam.ParameterValueType).TryParseToParamType(parValueTemp, parValue) Then

                            parValue = parValueTemp

                        End If

                        tmpRep.SetParameterValue(param.ParName, parValue)

                    End If
                End If
            Next
            ' Direct display never exports (ExportTo.None), so the shared routine either prints to
            ' a chosen printer or opens the viewer, depending on report.DirectPrint.
            DisplayReport(report, tmpRep, UI.ExportTo.None, report.DirectPrint)
        Catch ex As Exception

            MessageBox.Show(ex.Message, "Error - DisplayReport", System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

    <System.Runtime.CompilerServices.Extension>
    Public Sub DisplayReport(report As Report, paramControls As Dictionary(Of String, ParamControls), exportTo As UI.ExportTo, directPrint As Boolean)
        If report Is Nothing Then Throw New ArgumentNullException("report")
        If paramControls Is Nothing Then Throw New ArgumentNullException("paramControls")

        Try

            ' Set Debug Variable
            report.Manager.Variables.Update("@Debug", report.Debuging)
            ' Set SingleDoc Variable
            report.Manager.Variables.Update("@SingleDoc", False)
            ' Open the report      
            Dim tmpRep As ReportDocument = CrReportHelper.OpenReport(report.ReportPath, ReportServerDataSet.GetInstance.RepDataProviderName, ReportServerDataSet.GetInstance.RepDataConnectionString)
            ' Set the report parameters
            For Each param As Parameter In report.Parameters
                If tmpRep.IsParameterExists(param.ParName, True) Then

                    Dim rParam = tmpRep.GetParameterFieldByName(param.ParName)

                    If Not rParam Is Nothing Then
                        Dim parValue As Object = Nothing
                        If param.ParameterType.ParType = ParType.Variable Then
                            parValue = report.Manager.Variables.Item(param.ParameterType.AppVarName)
                        Else
                            ' paramControls needs an entry for every non-variable parameter that
                            ' exists in the document. A missing key throws KeyNotFoundException,
                            ' which the Catch shows as a message, and no report is produced.
                            parValue = paramControls(param.ParName).GetValue()
                        End If

                        Dim parValueConv As Object = Nothing
                        If Not CInt(rParam.ParameterValueType).TryParseToParamType(parValue, parValueConv) Then

                            parValueConv = parValue

                        End If

                        tmpRep.SetParameterValue(param.ParName, parValueConv)

                    End If
                End If
            Next
            ' The requested export target and print mode are passed through unchanged.
            DisplayReport(report, tmpRep, exportTo, directPrint)
        Catch ex As Exception

            MessageBox.Show(ex.Message, "Error - DisplayReport", System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Selects a report printer from printerSelection. PrintSettings must be initialized for report.Manager before calling this function.
    ''' </summary>
    ''' <param name="app"></param>
    Private Function SelectPrinter(app As ReportServerManager) As System.Drawing.Printing.PrinterSettings

        ' Returns the manager's printer settings after the user confirms the dialog, or Nothing on
        ' cancel, which the caller treats as an abort.
        Using printDialog As New System.Windows.Forms.PrintDialog

            ' Page ranges may be entered, but printing only the selection or only the current page
            ' is not offered.
            printDialog.UseEXDialog = True
            printDialog.AllowSelection = False
            printDialog.AllowSomePages = True
            printDialog.AllowCurrentPage = False

            ' Resets the page range to 0..0 before the dialog, so a range from an earlier print
            ' job does not carry over.
            app.PrinterSettings.FromPage = 0
            app.PrinterSettings.ToPage = 0

            printDialog.PrinterSettings = app.PrinterSettings

            If printDialog.ShowDialog = Forms.DialogResult.OK Then

                ' Setzen der ausgewählten Druckerinstellungen
                app.PrinterSettings = printDialog.PrinterSettings
                ' ResetPrinterSettings runs after the dialog's settings are adopted, and the
                ' manager's PrinterSettings is what gets returned, so whatever the reset changes
                ' shows up in the result.
                app.ResetPrinterSettings()
                Return app.PrinterSettings

            Else

                Return Nothing

            End If

        End Using

    End Function

    ''' <summary>
    ''' Writes each text variable into the formula field of the same name as a quoted string
    ''' literal, then repeats this for the subreports. Names with no matching field are skipped.
    ''' </summary>
    Private Sub SetTextVars(crReport As ReportDocument, textVars As TextVars)
        If crReport Is Nothing Then Throw New ArgumentNullException("crReport")
        If textVars Is Nothing Then Throw New ArgumentNullException("textVars")

        ' Text Variablen setzen
        For Each var As TextVar In textVars
            Dim frmFld As FormulaFieldDefinition = crReport.GetFormulaFieldByName(var.VarName)
            If Not frmFld Is Nothing Then
                ' Embedded double quotes are doubled so the text stays one string literal: a
                ' DisplayText of Say "Hi" becomes the formula "Say ""Hi""".
                frmFld.Text = """" & var.DisplayText.Replace("""", """""") & """"
            End If
        Next

        ' Sind Subreports vorhanden ?
        If Not crReport.IsSubreport Then

            ' Recursion starts only from the main report, because the IsSubreport check stops a
            ' subreport from walking subreports again.
            For Each subReport As ReportDocument In crReport.Subreports

                ' Rekursiver Aufruf um alle Subreport mit den TextVars zu versorgen
                SetTextVars(subReport, textVars)

            Next

        End If

    End Sub

    ''' <summary>
    ''' Owns tmpRep. Unless the viewer window takes it over, the Finally block closes and disposes
    ''' it, including after the early Exit Sub and Return paths.
    ''' </summary>
    Private Sub DisplayReport(report As Report, tmpRep As ReportDocument, exportTo As UI.ExportTo, directPrint As Boolean)

        ' Set True only once the viewer holds the document as its source. Without it, the document
        ' would be disposed while still on screen.
        Dim keepOpen As Boolean = False

        Try

            SetTextVars(tmpRep, report.TextVars)

            'If record exists ?
            If exportTo <> UI.ExportTo.None AndAlso Not tmpRep.HasRecords Then

                MessageBox.Show(RptSrvUIStrings.MsgTxtNoRecordFoundForReport, report.DisplayName, MessageBoxButton.OK, MessageBoxImage.Exclamation)

                Exit Sub

            End If

            ' Select Case True tests each Case expression in order and runs the first one that is
            ' True. ExportTo.None and any other value fall through to Case Else.
            Select Case True

                Case exportTo = UI.ExportTo.PDF

                    ReportExtensions.ExportTo(tmpRep, report, exportTo, RptSrvUIStrings.MsgTxtSaveAsPdf, ".pdf", "PDF Dateien (*.pdf)|*.pdf")

                Case exportTo = UI.ExportTo.ExcelData

                    ReportExtensions.ExportTo(tmpRep, report, exportTo, RptSrvUIStrings.MsgTxtSaveAsExel, ".xlsx", "Excel Dateien (*.xlsx)|*.xlsx")

                Case exportTo = UI.ExportTo.ExcelFormatted

                    ReportExtensions.ExportTo(tmpRep, report, exportTo, RptSrvUIStrings.MsgTxtSaveAsExel, ".xlsx", "Excel Dateien (*.xlsx)|*.xlsx")

                Case exportTo = UI.ExportTo.Word

                    ReportExtensions.ExportTo(tmpRep, report, exportTo, RptSrvUIStrings.MsgTxtSaveAsWord, ".doc", "Word Dateien (*.doc)|*.doc")

                ' CSV and Text share these dialog arguments, but ExportTo skips the dialog for
                ' both formats and writes into the configured ExportPath.
                Case exportTo = UI.ExportTo.CSV OrElse exportTo = UI.ExportTo.Text

                    ReportExtensions.ExportTo(tmpRep, report, exportTo, RptSrvUIStrings.MsgTxtSaveAsTxt, ".csv", "CSV Dateien (*.csv)|*.csv|Textdateien (*.txt)|*.txt")

                Case Else

                    If directPrint Then

                        ' Selects a report printer from printerSelection. PrintSettings must be initialized for report.Manager before calling this function.
                        Dim printSettings As System.Drawing.Printing.PrinterSettings = SelectPrinter(report.Manager)

                        ' Returns when the printer dialog was cancelled. The Finally block still
                        ' runs, so the document is disposed.
                        If printSettings Is Nothing Then

                            Return

                        End If

                        Dim pageSettings As New System.Drawing.Printing.PageSettings(printSettings)
                        ' The wait cursor is set just before the print job starts.
                        UIHelper.SetWaitCursor()
                        tmpRep.PrintToPrinter(printSettings, pageSettings, False)

                    Else

                        Dim window As New ReportDisplayWindow()
                        ' Lets the WPF window receive keyboard input while it is shown modelessly
                        ' next to Windows Forms code.
                        ElementHost.EnableModelessKeyboardInterop(window)
                        window.DataContext = report
                        window.Show()

                        ' Assigned after Show. From here the viewer owns the document, and
                        ' keepOpen prevents the Finally block from disposing it.
                        window.ReportDisplayControl.ReportSource = tmpRep
                        keepOpen = True

                    End If

            End Select

        Catch ex As Exception

            ' Errors from text variables, export or printing are shown here, and Finally still
            ' releases the document.
            MessageBox.Show(ex.Message, "Error - DisplayReport", System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)

        Finally

            If Not keepOpen AndAlso tmpRep IsNot Nothing Then
                tmpRep.Close()
                tmpRep.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Picks a target file and writes the report to it. CSV and Text go straight into
    ''' ExportSettings.ExportPath after an overwrite prompt. Every other format goes through a
    ''' SaveFileDialog that remembers the last folder. The file can then be opened automatically.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Friend Sub ExportTo(crReport As ReportDocument, report As Report, exportTo As UI.ExportTo, title As String, defaultExt As String, filter As String, Optional DocName As String = "")

        ' Check parameters
        If crReport Is Nothing Then Throw New ArgumentNullException("crReport")
        If report Is Nothing Then Throw New ArgumentNullException("report")

        Dim exportPath = report.ExportSettings.ExportPath
        Dim exportFileName = report.ExportSettings.ExportFileName
        Dim exportAddDatePrefix = report.ExportSettings.ExportAddDatePrefix
        Dim exportPrefixDateFormat = report.ExportSettings.ExportPrefixDateFormat
        Dim exportAutoOpen = report.ExportSettings.ExportAutoOpen
        Dim exportOpenWith = report.ExportSettings.ExportOpenWith

        ' File Dialog anzeigen
        Dim dfltFileName As String = ""

        Dim dlgRes As Boolean?
        Dim filePath As String = ""

        ' The default name is an optional date prefix, then ExportFileName, or if that is empty,
        ' the display name with dots removed and cleaned by ValidateFilename. For example, with
        ' the prefix enabled and display name Sales.Q1, the name is the formatted current date, an
        ' underscore, then SalesQ1.
        If String.IsNullOrWhiteSpace(DocName) Then

            Dim datePref As String = DateTime.Now.ToString(exportPrefixDateFormat)
            If exportAddDatePrefix Then
                dfltFileName = dfltFileName & datePref & "_"
            End If
            If String.IsNullOrEmpty(exportFileName) Then
                dfltFileName &= FileExtensions.ValidateFilename(report.DisplayName.Replace(".", ""), False, ControlChars.NullChar)
            Else
                dfltFileName &= exportFileName
            End If

        Else
            ' A DocName supplied by the caller replaces the whole computed name, date prefix
            ' included.
            dfltFileName = DocName
        End If

        Select Case exportTo

            Case UI.ExportTo.CSV, UI.ExportTo.Text

                ' Write Text

                If String.IsNullOrWhiteSpace(exportPath) Then
                    ' Text formats need a configured, existing export folder. If it is missing,
                    ' this throws rather than prompting, and the calling DisplayReport shows the
                    ' message.
                    Throw New InvalidOperationException(RptSrvUIStrings.ErrorExportPathNotSpecified)
                End If
                If Not Directory.Exists(exportPath) Then
                    Throw New DirectoryNotFoundException()
                End If

                Dim fInfos As New FileInfo(Path.Combine(exportPath, dfltFileName))

                ' An extension is added only when the name has none: Report becomes Report.csv or
                ' Report.txt, while a name already ending in .txt keeps that ending even for a CSV
                ' export.
                If String.IsNullOrEmpty(fInfos.Extension) Then

                    If exportTo = UI.ExportTo.CSV Then
                        dfltFileName = dfltFileName & ".csv"
                    ElseIf exportTo = UI.ExportTo.Text Then
                        dfltFileName = dfltFileName & ".txt"
                    End If

                End If

                filePath = Path.Combine(exportPath, dfltFileName)

                ' Answering No aborts without writing. Answering Yes lets the export overwrite the
                ' existing file.
                If File.Exists(filePath) Then
                    If MessageBox.Show("Die Datei existiert bereits, wollen Sie diese überschreiben ?", "Exportieren", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                        Return
                    End If
                End If
                ' Marks the text path as confirmed so the shared export block below runs.
                dlgRes = True

            Case Else
                Dim saveFileDialog As New SaveFileDialog With {
                         .Title = title,
                         .DefaultExt = defaultExt,
                         .Filter = filter}

                ' The folder last chosen in a save dialog is stored in ControlSettings and reused
                ' if it still exists. Otherwise the dialog opens in the user's Personal folder.
                Dim setVal As String = ControlSettings.Default.LastSelectedOutputPath

                If Not String.IsNullOrWhiteSpace(setVal) AndAlso Directory.Exists(setVal) Then

                    saveFileDialog.InitialDirectory = setVal

                Else

                    saveFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)

                End If

                saveFileDialog.FileName = dfltFileName
                ' ShowDialog returns a Nullable Boolean. Both False and Nothing skip the If below,
                ' so a cancelled dialog writes nothing and keeps the stored folder.
                dlgRes = saveFileDialog.ShowDialog()

                If dlgRes Then
                    filePath = saveFileDialog.FileName
                    ControlSettings.Default.LastSelectedOutputPath = Path.GetDirectoryName(saveFileDialog.FileName)
                    ControlSettings.Default.Save()
                End If

        End Select

        ' From here, filePath is either the confirmed text path or the file picked in the dialog.
        If dlgRes Then

            ' Cursor auf 'Sanduhr'
            UIHelper.SetWaitCursor()

            'dest options
            Dim CrDiskFileDestinationOptions As DiskFileDestinationOptions = New DiskFileDestinationOptions() With {
             .DiskFileName = filePath
            }

            'export options
            Dim ExportOpts As CrystalDecisions.Shared.ExportOptions = New CrystalDecisions.Shared.ExportOptions() With {
                .ExportDestinationType = ExportDestinationType.DiskFile,
                .ExportDestinationOptions = CrDiskFileDestinationOptions
            }

            ' Chooses the Crystal format for the disk export. The two Excel variants are set by
            ' casting numeric format codes directly.
            Select Case exportTo
                Case UI.ExportTo.PDF
                    ExportOpts.ExportFormatType = ExportFormatType.PortableDocFormat
                Case UI.ExportTo.ExcelData
                    ExportOpts.ExportFormatType = CType(17, ExportFormatType)
                Case UI.ExportTo.ExcelFormatted
                    ExportOpts.ExportFormatType = CType(16, ExportFormatType)
                Case UI.ExportTo.Word
                    ExportOpts.ExportFormatType = ExportFormatType.WordForWindows
                Case UI.ExportTo.CSV
                    ExportOpts.ExportFormatType = ExportFormatType.CharacterSeparatedValues
                Case UI.ExportTo.Text
                    ExportOpts.ExportFormatType = ExportFormatType.TabSeperatedText
            End Select

            ' CSV and Text bypass ExportOpts and go through ExportTextOrCSV, where the encoding
            ' and quote removal can be applied. Every other format is exported straight to disk by
            ' Crystal.
            Select Case exportTo
                Case UI.ExportTo.CSV
                    ExportTextOrCSV(crReport, filePath, report, ExportFormatType.CharacterSeparatedValues)
                Case UI.ExportTo.Text

                    ExportTextOrCSV(crReport, filePath, report, ExportFormatType.TabSeperatedText)
                Case Else

                    crReport.Export(ExportOpts)
            End Select

            ' When ExportOpenWith is set, that program starts with the quoted file path as its
            ' argument. Otherwise the file is started directly and opens with whatever program the
            ' system associates with it.
            If exportTo <> UI.ExportTo.None AndAlso exportAutoOpen Then

                If Not String.IsNullOrEmpty(exportOpenWith) Then

                    System.Diagnostics.Process.Start(exportOpenWith, """" & filePath & """")

                    Return

                End If

                System.Diagnostics.Process.Start(filePath)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Exports the report to a stream and decodes the bytes to a string. It then optionally strips
    ''' double quotes and writes the text with the code page from report.ExportCodePage, overwriting
    ''' any existing file.
    ''' </summary>
    Private Sub ExportTextOrCSV(crReport As ReportDocument, filePath As String, report As Report, formatType As ExportFormatType)

        Using stream As Stream = crReport.ExportToStream(formatType)
            Dim byteArray(Convert.ToInt32(stream.Length) - 1) As Byte
            stream.Read(byteArray, 0, Convert.ToInt32(stream.Length))
            Dim sw As StreamWriter = New StreamWriter(filePath, False, System.Text.Encoding.GetEncoding(report.ExportCodePage))

            Dim s As String
            ' Tab-separated output is decoded with the system default encoding and CSV output as
            ' UTF-8, before being re-encoded with the export code page.
            If formatType = ExportFormatType.TabSeperatedText Then
                s = System.Text.Encoding.Default.GetString(byteArray)
            Else
                s = System.Text.Encoding.UTF8.GetString(byteArray)
            End If
            ' Removes every double quote, including quotes inside field values, not only the ones
            ' that enclose fields.
            If report.RemoveQuotationMark Then
                s = s.Replace("""", "")
            End If
            sw.Write(s)
            sw.Close()
            stream.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Stellt sicher, dass die Report Parameter geschlossen werden
    ''' welche für andere Reports nicht verwendet werden.
    ''' </summary>
    ''' <param name="report"></param>
    <System.Runtime.CompilerServices.Extension>
    Public Sub CloseParameterWindow(report As Report)

        ' Looks only at the first key in openReports. If it belongs to a different report, that
        ' window is closed, and its Closed handler removes the entry from the dictionary.
        If openReports.Count > 0 Then

            Dim checkReport = openReports.Keys(0)

            If checkReport <> report.Key Then

                openReports(checkReport).Close()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Keeps one parameter window per report key. An existing window is brought to the front.
    ''' Otherwise the variables are refreshed, and a new window is bound to the report, shown and
    ''' registered.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Sub OpenParameterWindow(report As Report)

        If report Is Nothing Then Throw New ArgumentNullException("report")

        Dim win As ReportParameterWindow

        ' Runs first, so a window for another report is closed before this report's window is
        ' reused or created.
        CloseParameterWindow(report)

        If openReports.ContainsKey(report.Key) Then

            win = openReports.Item(report.Key)
            win.Activate()
            win.Focus()

        Else

            ' Variablen aktualisieren, damit diese in den Reports auch verwendet werden können
            report.Manager.Variables.RefreshVariables()

            win = New ReportParameterWindow
            win.DataContext = report

            ' Check if Intilialize Successful
            If win.HasInitError Then Exit Sub

            ' Reached only when initialization succeeded, so a failed window is never shown or
            ' registered. The Closed handler removes the entry again, which frees the key for the
            ' next open.
            AddHandler win.Closed, AddressOf Win_Closed
            Forms.Integration.ElementHost.EnableModelessKeyboardInterop(win)
            win.Show()
            win.Activate()
            win.Focus()
            openReports.Add(report.Key, win)

        End If

    End Sub


    ''' <summary>
    ''' Lists every column of every report table as TableName:Column. For example, table Orders with
    ''' column Id gives Orders:Id. Without a Manager the list comes back empty.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function GetTableColumns(report As Report) As ObservableCollection(Of String)

        If report Is Nothing Then Throw New ArgumentNullException("report")

        Dim tblColumns As ObservableCollection(Of String) = New ObservableCollection(Of String)

        If report.Manager Is Nothing Then

            Return tblColumns

        End If

        For Each table As Api.Table In report.Tables

            Dim cols As ObservableCollection(Of String) = report.Manager.GetDBColumns(table.TableName)

            For Each col In cols

                tblColumns.Add(table.TableName & ":" & col)

            Next

        Next

        Return tblColumns

    End Function

    ''' <summary>
    ''' Closes windows one at a time, looking each type up again after every Close until none is
    ''' found. Parameter windows are always closed; definition windows are closed unless
    ''' onlyParamWindows is True.
    ''' </summary>
    Friend Sub CloseWindows(Optional onlyParamWindows As Boolean = False)

        ' Alle offenen Parameter Windows schliessen
        Dim win As Window

        win = UIHelper.FindWindow(GetType(ReportParameterWindow))

        While Not win Is Nothing

            win.Close()
            win = UIHelper.FindWindow(GetType(ReportParameterWindow))

        End While

        ' Closing tracked windows already fires Win_Closed. Clearing afterwards also drops any
        ' entry that is still left.
        openReports.Clear()

        If Not onlyParamWindows Then

            win = UIHelper.FindWindow(GetType(ReportDefinitionWindow))

            While Not win Is Nothing

                win.Close()
                win = UIHelper.FindWindow(GetType(ReportDefinitionWindow))

            End While

        End If

    End Sub

    ''' <summary>
    ''' Unhooks itself and removes the closed window's report key from openReports, so a later
    ''' OpenParameterWindow creates a fresh window instead of activating a closed one.
    ''' </summary>
    Private Sub Win_Closed(sender As Object, e As System.EventArgs)

        Dim win As ReportParameterWindow = TryCast(sender, ReportParameterWindow)

        If win IsNot Nothing Then

            RemoveHandler win.Closed, AddressOf Win_Closed
            Dim report As Report = TryCast(win.DataContext, Report)

            If report IsNot Nothing AndAlso openReports.ContainsKey(report.Key) Then

                openReports.Remove(report.Key)

            End If

        End If

    End Sub

#End Region

End Module
