' Brings a Report record in line with the Crystal Reports file it points to. The public extension
' methods check the report and its file, then open the file through CrReportHelper with the report
' server's data provider and connection string. They pass the open ReportDocument to private
' workers that add the missing tables, text variables and parameters to the report's collections.
' The text-variable and parameter workers also delete entries the file no longer has and renumber
' the remaining ones to 1..n. ImportReport runs all three workers in one pass after storing the
' file name and display name, while each other public method runs one worker. Every public method
' except UpdateTables asks for a Yes/No confirmation when the manager's display language is not
' "D".
Imports System.IO
Imports Ixtelix.Core.TypeExtensions
Imports Ixtelix.Data
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.ReportServer.Dal
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Windows

Friend Module ReportExtensions

#Region "Public Constants"

    Friend Const VarNameSingleDoc As String = "@SingleDoc"
    Friend Const VarNameDebug As String = "@Debug"

#End Region


#Region "Public Methods"

    <Runtime.CompilerServices.Extension>
    Friend Sub ImportReport(ByVal report As Report)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        ' Passes the report's own stored path, so the file name and fallback display name below
        ' come from that same path.
        ImportReport(report, report.ReportPath)
    End Sub

    <Runtime.CompilerServices.Extension>
    Friend Sub ImportReport(ByVal report As Report, ByVal reportPath As String)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        ' File.Exists is false for a null or empty path, so those cases also end here with an
        ' ArgumentException.
        If Not File.Exists(reportPath) Then Throw New ArgumentException(String.Format("Die Reportdatei ""{0}"" wurde nicht gefunden.", reportPath), NameOf(reportPath))
        If report.Manager.DisplayLanguage <> "D"c Then
            ' The box defaults to No, and any answer other than Yes, including closing it, returns
            ' before the report is touched.
            If ShowMessage(String.Format(RepUtilityStrings.MsgWarningOtherLanguage, report.Manager.DisplayLanguage), RepUtilityStrings.MsgWarningOtherLanguageTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) <> MessageBoxResult.Yes Then Return
        End If
        report.ReportFileName = Path.GetFileName(reportPath)
        Using crReport As ReportDocument = CrReportHelper.OpenReport(reportPath, ReportServerDataSet.GetInstance.RepDataProviderName, ReportServerDataSet.GetInstance.RepDataConnectionString)
            ' A display name that is already set is kept. An empty one takes the Crystal summary
            ' title, else the file name without extension, so "C:\rep\Sales.rpt" with no title
            ' gives "Sales".
            If String.IsNullOrWhiteSpace(report.DisplayName) Then
                If String.IsNullOrWhiteSpace(crReport.SummaryInfo.ReportTitle) Then
                    report.DisplayName = Path.GetFileNameWithoutExtension(reportPath)
                Else
                    report.DisplayName = crReport.SummaryInfo.ReportTitle
                End If
            End If
            ' Commits the file name and display name before any child rows are added; those rows
            ' copy report.Key.
            report.EndEdit()
            report.Manager.Reports.Refresh()
            ' All three workers read the one open document, which is disposed when the Using block
            ' ends.
            UpdateTables(report, crReport)
            UpdateTextVars(report, crReport)
            UpdateParameters(report, crReport)
        End Using
    End Sub

    <Runtime.CompilerServices.Extension>
    Friend Sub UpdateTables(ByVal report As Report)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        If Not File.Exists(report.ReportPath) Then Throw New ArgumentException(String.Format("Reportdatei ""{0}"" konnte nicht gefunden werden.", report.ReportPath), NameOf(report))
        ' Unlike the other entry points, table updates need no language confirmation.
        Using crReport As ReportDocument = CrReportHelper.OpenReport(report.ReportPath, ReportServerDataSet.GetInstance.RepDataProviderName, ReportServerDataSet.GetInstance.RepDataConnectionString)
            UpdateTables(report, crReport)
        End Using
    End Sub

    <Runtime.CompilerServices.Extension>
    Friend Sub UpdateTextVars(ByVal report As Report)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        If Not File.Exists(report.ReportPath) Then Throw New ArgumentException(String.Format("Reportdatei ""{0}"" konnte nicht gefunden werden.", report.ReportPath), NameOf(report))
        If report.Manager.DisplayLanguage <> "D"c Then
            If ShowMessage(String.Format(RepUtilityStrings.MsgWarningOtherLanguage, report.Manager.DisplayLanguage), RepUtilityStrings.MsgWarningOtherLanguageTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) <> MessageBoxResult.Yes Then Return
        End If
        Using crReport As ReportDocument = CrReportHelper.OpenReport(report.ReportPath, ReportServerDataSet.GetInstance.RepDataProviderName, ReportServerDataSet.GetInstance.RepDataConnectionString)
            UpdateTextVars(report, crReport)
        End Using
    End Sub

    <Runtime.CompilerServices.Extension>
    Friend Sub UpdateParameters(ByVal report As Report)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        If Not File.Exists(report.ReportPath) Then Throw New ArgumentException(String.Format("Reportdatei ""{0}"" konnte nicht gefunden werden.", report.ReportPath), NameOf(report))
        If report.Manager.DisplayLanguage <> "D"c Then
            If ShowMessage(String.Format(RepUtilityStrings.MsgWarningOtherLanguage, report.Manager.DisplayLanguage), RepUtilityStrings.MsgWarningOtherLanguageTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) <> MessageBoxResult.Yes Then Return
        End If
        Using crReport As ReportDocument = CrReportHelper.OpenReport(report.ReportPath, ReportServerDataSet.GetInstance.RepDataProviderName, ReportServerDataSet.GetInstance.RepDataConnectionString)
            UpdateParameters(report, crReport)
        End Using
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' MessageBox.Show with the WPF enums passed as numbers. Mono has no WPF and cannot compile a
    ''' method whose body names a WPF type; kept here, the import runs there unless a message is shown.
    ''' </summary>
    Private Function ShowMessage(text As String, caption As String, button As Integer, icon As Integer, defaultResult As Integer) As Integer
        ' Callers pass WPF enum values, which widen to Integer; they are cast back here, and the
        ' returned Integer is compared against MessageBoxResult values by callers.
        Return MessageBox.Show(text, caption, CType(button, MessageBoxButton), CType(icon, MessageBoxImage), CType(defaultResult, MessageBoxResult))
    End Function

    ''' <summary>
    ''' Only adds a row for each database table location not yet recorded; existing rows are left
    ''' unchanged and none are removed.
    ''' </summary>
    Private Sub UpdateTables(ByVal report As Report, ByVal crReport As ReportDocument)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        If crReport Is Nothing Then Throw New ArgumentNullException(NameOf(crReport))
        For Each crTable As CrystalDecisions.CrystalReports.Engine.Table In crReport.Database.Tables
            If Not report.Tables.Exists(crTable.Location) Then
                Dim table As Ixtelix.ReportServer.Api.Table = report.Tables.AddNew
                table.ReportKey = report.Key
                table.TableType = 1
                table.TableName = crTable.Location
                table.EndEdit()
            End If
        Next crTable
    End Sub

    ''' <summary>
    ''' sortNr is shared by reference with the main report and every subreport, so numbering runs
    ''' on. For example, three valid main formulas get 1..3 and a subreport's two get 4..5.
    ''' </summary>
    Private Sub UpdateTextVars(ByVal report As Report, ByVal crReport As ReportDocument)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        If crReport Is Nothing Then Throw New ArgumentNullException(NameOf(crReport))
        Dim sortNr As Integer = 1
        ' Rows are found by formula name alone, so a subreport formula with the same name as a
        ' main-report formula updates that same row and overwrites its text and sort.
        UpdateTextVars(report, crReport, sortNr)
        'Unterreports
        Dim crSubReport As ReportDocument
        For Each crSubReport In crReport.Subreports
            UpdateTextVars(report, crSubReport, sortNr)
        Next crSubReport
        'Nicht mehr existierende Symbole löschen
        DeleteNotExistsTextVar(report, crReport)
        'Sortnummer anpassen
        sortNr = 0
        ' Renumbers in the current sort order to close gaps left by deletions, so sorts 1, 2, 4
        ' become 1, 2, 3.
        For Each textVar As TextVar In report.TextVars.OrderBy(Function(txt) txt.VarSort)
            sortNr += 1
            textVar.VarSort = sortNr
            textVar.EndEdit()
        Next textVar
        report.TextVars.Refresh()
    End Sub

    Private Sub UpdateTextVars(ByVal report As Report, ByVal crReport As ReportDocument, ByRef sortNr As Integer)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        If crReport Is Nothing Then Throw New ArgumentNullException(NameOf(crReport))
        'Formelfelder übernehmen
        For Each formFieldDef As FormulaFieldDefinition In crReport.DataDefinition.FormulaFields
            ' Formulas that fail the validity check are skipped and use no sort number.
            If CrReportExtensions.IsFieldValid(formFieldDef) Then
                Dim txt As TextVar = report.TextVars.Find(formFieldDef.Name)
                If txt Is Nothing Then
                    txt = report.TextVars.AddNew
                    txt.ReportKey = report.Key
                    txt.VarName = formFieldDef.Name
                End If
                ' RemoveBrackets gets the double quote as both delimiters. Each doubled quote is
                ' then collapsed to one, so the Crystal literal's escaped "" shows as a single
                ' quote.
                Dim displayText As String = RemoveBrackets(formFieldDef.Text.Trim, """"c, """"c).Replace("""""", """")
                Const DiplayTextMaxLen As Integer = 500
                ' Text of 500 characters or more is cut to its first 499. A 600-character formula
                ' keeps 499 characters, and one of exactly 499 is kept whole.
                If displayText.Length > DiplayTextMaxLen - 1 Then
                    txt.DisplayText = displayText.Substring(0, DiplayTextMaxLen - 1)
                Else
                    txt.DisplayText = displayText
                End If
                ' Sort numbers are set for existing variables as well, so the formula order in the
                ' file replaces any earlier order.
                txt.VarSort = sortNr
                txt.EndEdit()
                sortNr += 1
            End If
        Next formFieldDef
    End Sub

    ''' <summary>
    ''' Reads only the main document's parameter fields; subreports are not visited here.
    ''' </summary>
    Private Sub UpdateParameters(ByVal report As Report, ByVal crReport As ReportDocument)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        If crReport Is Nothing Then Throw New ArgumentNullException(NameOf(crReport))
        Dim sortNr As Integer = 1
        For Each crParameter As ParameterField In crReport.ParameterFields
            If CrReportExtensions.IsParamValid(crParameter) Then
                Dim parameter As Parameter = report.Parameters.Find(crParameter.Name)
                If parameter Is Nothing Then
                    parameter = report.Parameters.AddNew
                    parameter.ReportKey = report.Key
                    parameter.ParName = crParameter.Name
                    ' The default parameter type is chosen only when the row is new, so a type
                    ' already assigned survives reimport.
                    parameter.ParameterTypeKey = GetDefaultParamTypeKey(crParameter, report.Manager.ParameterTypes)
                End If
                ' A display name already set is kept; only a blank one takes the Crystal prompt
                ' text.
                If String.IsNullOrWhiteSpace(parameter.DisplayName) Then
                    parameter.DisplayName = crParameter.PromptText
                End If
                parameter.ParSort = sortNr
                ' Mandatory flag and Crystal value kind are refreshed on every run. The kind is
                ' stored as the enum's integer value.
                parameter.ParMandatory = Not crParameter.IsOptionalPrompt
                parameter.ParCrType = CType(crParameter.ParameterValueType, Integer)
                parameter.EndEdit()
                sortNr += 1
            End If
        Next crParameter
        'Nicht mehr existierende Parameter löschen
        DeleteNotExistsParam(report, crReport)
        'Sortnummer anpassen
        sortNr = 0
        ' As with text variables, this closes the gaps in ParSort that deletions left.
        For Each parameter As Parameter In report.Parameters.OrderBy(Function(txt) txt.ParSort)
            sortNr += 1
            parameter.ParSort = sortNr
            parameter.EndEdit()
        Next parameter
        report.Parameters.Refresh()
    End Sub

    Private Sub DeleteNotExistsParam(ByVal report As Report, ByVal crReport As ReportDocument)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        If crReport Is Nothing Then Throw New ArgumentNullException(NameOf(crReport))
        ' Counts down from the last index, so deleting an entry cannot shift an entry not yet
        ' visited.
        For inx As Integer = report.Parameters.Count - 1 To 0 Step -1
            If Not CrReportExtensions.IsParameterExists(crReport, report.Parameters(inx).ParName, True) Then report.Parameters(inx).Delete()
        Next inx
    End Sub

    Private Sub DeleteNotExistsTextVar(ByVal report As Report, ByVal crReport As ReportDocument)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        If crReport Is Nothing Then Throw New ArgumentNullException(NameOf(crReport))
        ' Same backward walk as for parameters, with each variable name checked against the
        ' formula fields of the main document.
        For inx As Integer = report.TextVars.Count - 1 To 0 Step -1
            If Not CrReportExtensions.IsFormulaFieldExists(crReport, report.TextVars(inx).VarName, True) Then report.TextVars(inx).Delete()
        Next inx
    End Sub

    ''' <summary>
    ''' Maps a Crystal parameter value kind to the key of a web-app parameter type. Number,
    ''' currency, string, date-time and time kinds all map to a manual combo box, boolean maps to a
    ''' check box, and date maps to a date picker.
    ''' </summary>
    Private Function GetDefaultParamTypeKey(ByVal parameter As ParameterField, ByVal parameterTypes As ParameterTypes) As Guid
        If parameter Is Nothing Then Throw New ArgumentNullException(NameOf(parameter))
        If parameterTypes Is Nothing Then Throw New ArgumentNullException(NameOf(parameterTypes))
        ' An empty type list yields Nothing without a lookup, and so does any value kind not
        ' listed below.
        If parameterTypes.Count = 0 Then Return Nothing
        With parameter
            Select Case .ParameterValueType
                Case ParameterValueKind.NumberParameter
                    Return parameterTypes.GetKeyByParTypeAndAppType(ParType.ManualComboBox, AppType.WebApp)
                Case ParameterValueKind.CurrencyParameter
                    Return parameterTypes.GetKeyByParTypeAndAppType(ParType.ManualComboBox, AppType.WebApp)
                Case ParameterValueKind.BooleanParameter
                    Return parameterTypes.GetKeyByParTypeAndAppType(ParType.CheckBox, AppType.WebApp)
                Case ParameterValueKind.DateParameter
                    Return parameterTypes.GetKeyByParTypeAndAppType(ParType.Datepicker, AppType.WebApp)
                Case ParameterValueKind.StringParameter
                    Return parameterTypes.GetKeyByParTypeAndAppType(ParType.ManualComboBox, AppType.WebApp)
                Case ParameterValueKind.DateTimeParameter
                    Return parameterTypes.GetKeyByParTypeAndAppType(ParType.ManualComboBox, AppType.WebApp)
                Case ParameterValueKind.TimeParameter
                    Return parameterTypes.GetKeyByParTypeAndAppType(ParType.ManualComboBox, AppType.WebApp)
            End Select
        End With
        Return Nothing
    End Function

#End Region

End Module
