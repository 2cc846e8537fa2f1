' Loads a Crystal Reports document for a Report, fills its parameters, and then previews, exports,
' prints or counts the pages of it. Each public method checks its Report and calls AutoSetParams.
' AutoSetParams updates two manager variables, opens the document through
' CrReportHelper.OpenReport and sets each parameter the document declares. Some methods then call
' SetRepParValues for one caller-named parameter, and preview, print and page count stop when it
' returns False. Close takes no argument, so CrReportHelper holds the open document; the other
' public methods call Close when they finish, but PreviewReport calls it only when a parameter
' fails. The private converters move margin values between hundredths of an inch, millimetres and
' report units.
Imports System.Windows
Imports Ixtelix.ReportServer
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.ReportServer.Dal
Imports Ixtelix.ReportServer.Utility
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared


Public Module CrRepHelpers

    ''' <summary>
    ''' On success the document stays open, because it becomes both the DataContext and the
    ''' ReportSource of the new ReportDisplayWindow. A null document from AutoSetParams exits
    ''' without showing anything.
    ''' </summary>
    Public Sub PreviewReport(report As Report, Optional crParamName As String = Nothing, Optional crParamValue As Object = Nothing)
        If report Is Nothing Then Throw New ArgumentNullException("report")

        If Not IO.File.Exists(report.ReportPath) Then Throw New IO.FileNotFoundException(RptSrvUIStrings.ErrorFileWasNotFound, report.ReportPath)

        Dim rep As ReportDocument = AutoSetParams(report)

        If rep Is Nothing Then Exit Sub

        ' SetRepParValues runs only when a name is given. A False result has already shown its own
        ' message, so this just closes the report and stops.
        If Not String.IsNullOrWhiteSpace(crParamName) AndAlso Not SetRepParValues(rep, crParamName, crParamValue) Then
            CrReportHelper.Close()
            Exit Sub
        End If

        Dim wnd As New ReportDisplayWindow With {
            .DataContext = rep
        }
        wnd.Show()
        wnd.ReportDisplayControl.ReportSource = rep
    End Sub

    ''' <summary>
    ''' Export errors are shown in a message box rather than rethrown, and the document is closed
    ''' either way.
    ''' </summary>
    Public Sub ExportRepToDisk(Report As Report, fileName As String)
        If Report Is Nothing Then Throw New ArgumentNullException("Report")

        If Not IO.File.Exists(Report.ReportPath) Then Throw New IO.FileNotFoundException(RptSrvUIStrings.ErrorFileWasNotFound, Report.ReportPath)

        Dim rep As ReportDocument = AutoSetParams(Report)

        Try
            rep.ExportToDisk(ExportFormatType.PortableDocFormat, fileName)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error exporting the document", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Closes and disposes the document that AutoSetParams opened through CrReportHelper.
            CrReportHelper.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is exported, and no message appears, when AutoSetParams yields no document or the
    ''' filled document has no records. ExportTo receives the dialog title, extension, filter and
    ''' suggested file name.
    ''' </summary>
    Public Sub GetRptAsPdf(report As Report, filename As String)

        If report Is Nothing Then Throw New ArgumentNullException("Report")

        If Not IO.File.Exists(report.ReportPath) Then Throw New IO.FileNotFoundException(RptSrvUIStrings.ErrorFileWasNotFound, report.ReportPath)

        Try
            Dim crDoc As ReportDocument = AutoSetParams(report)
            If crDoc Is Nothing Then Exit Sub
            If Not crDoc.HasRecords Then Exit Sub
            crDoc.ExportTo(report, ExportTo.PDF, RptSrvUIStrings.MsgTxtSaveAsPdf, ".pdf", "PDF Datei (*.pdf)|*.pdf", filename)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error exporting the document", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            CrReportHelper.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing when the export fails. The stream is produced by
    ''' ExportToStream before Finally closes the document.
    ''' </summary>
    Public Function GetRepAsStream(report As Report) As IO.Stream
        If report Is Nothing Then Throw New ArgumentNullException("Report")

        If Not IO.File.Exists(report.ReportPath) Then Throw New IO.FileNotFoundException(RptSrvUIStrings.ErrorFileWasNotFound, report.ReportPath)

        Dim rep As ReportDocument = AutoSetParams(report)
        Try
            Return rep.ExportToStream(ExportFormatType.PortableDocFormat)
        Catch ex As Exception
            Return Nothing
        Finally
            CrReportHelper.Close()
        End Try
    End Function


    ''' <summary>
    ''' Sends pages startPageN through endPageN of the filled report to the printer named in
    ''' printSettings, using that printer's copy count and collation.
    ''' </summary>
    Public Sub Print(report As Report, printSettings As Printing.PrinterSettings, startPageN As Integer, endPageN As Integer, Optional crParamName As String = Nothing, Optional crParamValue As Object = Nothing)
        If report Is Nothing Then Throw New ArgumentNullException("report")

        Dim rep As ReportDocument = AutoSetParams(report)

        ' Set params value, it means (if any)

        If Not String.IsNullOrWhiteSpace(crParamName) AndAlso Not SetRepParValues(rep, crParamName, crParamValue) Then
            CrReportHelper.Close()
            Exit Sub
        End If

        ' The report's own margins are read before CopyFrom and reapplied afterwards, so the
        ' report prints with its designed margins after the printer and page settings are copied.
        Dim prMargins As PageMargins = rep.FormatEngine.PrintOptions.PageMargins
        DebugPageMargins(prMargins)

        Dim pgSettings As New Printing.PageSettings(printSettings)

        rep.PrintOptions.CopyFrom(printSettings, pgSettings)

        DebugPageMargins(rep.PrintOptions.PageMargins)

        rep.PrintOptions.ApplyPageMargins(prMargins)
        DebugPageMargins(rep.PrintOptions.PageMargins)

        rep.PrintOptions.PrinterName = printSettings.PrinterName

        Try
            rep.PrintToPrinter(printSettings.Copies, printSettings.Collate, startPageN, endPageN)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error Print Report", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Finally
            CrReportHelper.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 when the named parameter is not found, and otherwise the formatting engine's last
    ''' page number; the document is closed in both cases.
    ''' </summary>
    Public Function GetLastPageNumber(report As Report, Optional crParamName As String = Nothing, Optional crParamValue As Object = Nothing) As Integer
        If report Is Nothing Then Throw New ArgumentNullException("report")

        Dim rep As ReportDocument = AutoSetParams(report)
        Try
            If Not String.IsNullOrWhiteSpace(crParamName) AndAlso Not SetRepParValues(rep, crParamName, crParamValue) Then
                Return -1
            End If
            Dim reportContext As New ReportPageRequestContext
            Return rep.FormatEngine.GetLastPageNumber(reportContext)
        Finally
            CrReportHelper.Close()
        End Try
    End Function

    ''' <summary>
    ''' Parameters of the Report that the document does not declare are skipped. A Variable-type
    ''' parameter takes the manager variable named by AppVarName, and any other parameter gets a
    ''' fixed fallback chosen by its Crystal value kind. The value is then converted to the document
    ''' field's type, and if that conversion fails the unconverted value is set as is.
    ''' </summary>
    Private Function AutoSetParams(report As Report) As ReportDocument
        If report Is Nothing Then Throw New ArgumentNullException("report")

        ' These variables are set before GetTmpRep opens the document.
        report.Manager.Variables.Update("@Debug", report.Debuging)
        report.Manager.Variables.Update("@SingleDoc", True)

        Dim reportDoc = GetTmpRep(report.ReportPath)

        For Each param In report.Parameters
            If reportDoc.IsParameterExists(param.ParName) Then
                Dim crParam As ParameterField = reportDoc.GetParameterFieldByName(param.ParName)
                If crParam IsNot Nothing Then
                    Dim fieldValueType As Type
                    Dim value As Object = Nothing
                    Dim originalValue As Object

                    If param.ParameterType.ParType = ParType.Variable Then
                        originalValue = report.Manager.Variables(param.ParameterType.AppVarName)
                    Else
                        Select Case param.ParCrType
                            Case ParameterValueKind.NumberParameter, ParameterValueKind.CurrencyParameter
                                originalValue = Integer.MaxValue
                            Case ParameterValueKind.DateParameter, ParameterValueKind.DateTimeParameter, ParameterValueKind.TimeParameter
                                originalValue = #1/1/2222#
                            Case ParameterValueKind.BooleanParameter
                                originalValue = False
                            Case Else
                                originalValue = "ATNOVALUE"
                        End Select
                    End If

                    If Not Api.ParameterExtensions.TryParseToParamType(Of Object)(CInt(crParam.ParameterValueType), originalValue, value) Then
                        value = originalValue
                    End If

                    reportDoc.SetParameterValue(param.ParName, value)
                End If
            End If
        Next
        Return reportDoc


    End Function


    ''' <summary>
    ''' The provider name and connection string come from the ReportServerDataSet singleton
    ''' instance.
    ''' </summary>
    Private Function GetTmpRep(reportFilePath As String) As ReportDocument
        Return CrReportHelper.OpenReport(reportFilePath, ReportServerDataSet.GetInstance.RepDataProviderName, ReportServerDataSet.GetInstance.RepDataConnectionString)
    End Function

    ''' <summary>
    ''' Matches the first field whose name equals crParamName ignoring case, so "orderid" sets
    ''' "OrderId", and a Guid is passed in its string form. When no field matches, the user sees a
    ''' message and the caller gets False.
    ''' </summary>
    Private Function SetRepParValues(report As ReportDocument, crParamName As String, crParamValue As Object) As Boolean
        If report Is Nothing Then Return False
        For Each field As ParameterField In report.ParameterFields
            If String.Equals(crParamName, field.Name, StringComparison.CurrentCultureIgnoreCase) Then
                If TypeOf (crParamValue) Is Guid Then
                    report.SetParameterValue(field.Name, crParamValue.ToString)
                Else
                    report.SetParameterValue(field.Name, crParamValue)
                End If

                Return True
            End If
        Next

        MessageBox.Show($"The parameter ""{crParamName}"" value is missing.", "Print report", MessageBoxButton.OK, MessageBoxImage.Exclamation)

        Return False
    End Function


    Private Function SetZeroMargin(printSettings As Printing.PrinterSettings) As Printing.PageSettings
        Dim pgSettings As New Printing.PageSettings With {
           .PrinterSettings = printSettings
        }
        Return pgSettings
    End Function

    Private Sub DebugPageSettings(pageSettings As Printing.PageSettings)

    End Sub

    Private Sub DebugPageMargins(pageMargins As PageMargins)
        Dim L As Decimal = pageMargins.leftMargin * Koef
        Dim T As Decimal = pageMargins.topMargin * Koef
        Dim R As Decimal = pageMargins.rightMargin * Koef
        Dim B As Decimal = pageMargins.bottomMargin * Koef

    End Sub

    ''' <summary>
    ''' Example: 100 hundredths give 25.4 mm, and 25.4 / 0.0175 = 1451.43, which rounds up to 1452
    ''' units.
    ''' </summary>
    Private Function HundredthsOfInchToCRUnits(value As Decimal) As Integer
        Return MilimetersToCRUnit(HundredthsOfInchToMilimeters(CSng(value)))
    End Function

    ''' <summary>
    ''' Example: 1452 units give 25.41 mm, and 25.41 × 0.03937 × 100 = 100.04, which rounds up to
    ''' 101. A round trip starting from 100 can therefore end one higher, because both directions
    ''' round up.
    ''' </summary>
    Private Function CRUnitsToHundredthsOfInch(value As Integer) As Integer
        Return MilimetersToHundredthsOfInch(CRUnitsToMilimeters(value))
    End Function

    Private Function CRUnitsToMilimeters(value As Integer) As Decimal
        Return value * Koef
    End Function

    Private Function HundredthsOfInchToMilimeters(value As Single) As Decimal
        Return CDec((System.Math.Round(value / 100 * 25.4, 4)))
    End Function

    Private Function MilimetersToCRUnit(value As Decimal) As Integer
        Return System.Convert.ToInt32(System.Math.Ceiling(value / Koef))
    End Function

    Private Function MilimetersToHundredthsOfInch(value As Decimal) As Integer
        Return System.Convert.ToInt32(System.Math.Ceiling(value * MilimeterToInch * 100D))
    End Function

    ' http://en.wikipedia.org/wiki/Conversion_of_units
    ' r.e. inch <-> mm
    Private Const Koef As Decimal = 0.0175D
    Private Const MilimeterToInch As Decimal = 0.03937D


End Module
