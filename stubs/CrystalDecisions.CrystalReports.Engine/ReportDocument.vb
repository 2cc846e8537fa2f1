' A stand-in for CrystalDecisions.CrystalReports.Engine (SAP Crystal Reports runtime), which is not
' to be had here. It holds only the types and members that the report server parts (005, 006, 026)
' use. A report definition is a small XML file instead of an .rpt file:
'   <Report title="...">
'     <Table location="tblX" />
'     <Formula name="fl_t_Title" text="&quot;Text&quot;" />
'     <Parameter name="fl_p_Year" prompt="Year" optional="true" valueKind="NumberParameter" />
'     <Subreport> (the same elements) </Subreport>
'   </Report>
' Formulas are string formula fields and parameters report parameters. Nothing is rendered:
' printing, exporting and reading records throw NotSupportedException.

Imports System.Drawing.Printing
Imports System.IO
Imports System.Xml
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Implements IDisposable

        Private _isSubreport As Boolean

        Public ReadOnly Property Database As New Database()
        Public ReadOnly Property DataDefinition As New DataDefinition()
        Public ReadOnly Property ParameterFields As New List(Of ParameterField)
        Public ReadOnly Property Subreports As New List(Of ReportDocument)
        Public ReadOnly Property ReportOptions As New ReportOptions()
        Public ReadOnly Property SummaryInfo As New SummaryInfo()
        Public ReadOnly Property PrintOptions As New PrintOptions()
        Public ReadOnly Property FormatEngine As New FormatEngine(Me)

        Public ReadOnly Property IsSubreport As Boolean
            Get
                Return _isSubreport
            End Get
        End Property

        Public ReadOnly Property HasRecords As Boolean
            Get
                Throw NotRendered()
            End Get
        End Property

        Public Sub Load(filename As String)
            Dim xml As New XmlDocument()
            xml.Load(filename)
            ReadDefinition(Me, xml.DocumentElement)
        End Sub

        ''' <summary>
        ''' This stub ignores saveDataWithReport, whereas Crystal uses it to decide whether the
        ''' report's saved data goes into the file.
        ''' </summary>
        Public Sub SaveAs(filename As String, saveDataWithReport As Boolean)
            Dim xml As New XmlDocument()
            xml.AppendChild(WriteDefinition(Me, xml.CreateElement("Report")))
            xml.Save(filename)
        End Sub

        ''' <summary>The values only matter to the renderer, which the stand-in does not have.</summary>
        Public Sub SetParameterValue(name As String, val As Object)
        End Sub

        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
            Throw NotRendered()
        End Sub

        Public Sub PrintToPrinter(printerSettings As PrinterSettings, pageSettings As PageSettings, reformatReportPageSettings As Boolean)
            Throw NotRendered()
        End Sub

        Public Sub ExportToDisk(formatType As ExportFormatType, fileName As String)
            Throw NotRendered()
        End Sub

        Public Function ExportToStream(formatType As ExportFormatType) As Stream
            Throw NotRendered()
        End Function

        Public Sub Export(options As ExportOptions)
            Throw NotRendered()
        End Sub

        ''' <summary>
        ''' Close does nothing here, whereas in Crystal it closes the report and releases its
        ''' resources. Dispose in this stub therefore frees nothing.
        ''' </summary>
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Friend Shared Function NotRendered() As NotSupportedException
            Return New NotSupportedException("Crystal Reports is not available: the stand-in does not render reports.")
        End Function

        Private Shared Sub ReadDefinition(report As ReportDocument, element As XmlElement)
            report.SummaryInfo.ReportTitle = element.GetAttribute("title")
            For Each child As XmlElement In element.ChildNodes.OfType(Of XmlElement)()
                Select Case child.Name
                    Case "Table"
                        report.Database.Tables.Add(New Table() With {.Location = child.GetAttribute("location")})
                    Case "Formula"
                        report.DataDefinition.FormulaFields.Add(New FormulaFieldDefinition() With {.Name = child.GetAttribute("name"), .Text = child.GetAttribute("text")})
                    Case "Parameter"
                        report.ParameterFields.Add(New ParameterField() With {
                            .Name = child.GetAttribute("name"),
                            .PromptText = child.GetAttribute("prompt"),
                            .IsOptionalPrompt = child.GetAttribute("optional") = "true",
                            .ParameterValueType = CType([Enum].Parse(GetType(ParameterValueKind), child.GetAttribute("valueKind")), ParameterValueKind)})
                    Case "Subreport"
                        Dim subReport As New ReportDocument() With {._isSubreport = True}
                        ReadDefinition(subReport, child)
                        report.Subreports.Add(subReport)
                End Select
            Next
        End Sub

        Private Shared Function WriteDefinition(report As ReportDocument, element As XmlElement) As XmlElement
            Dim xml As XmlDocument = element.OwnerDocument
            element.SetAttribute("title", report.SummaryInfo.ReportTitle)
            For Each tbl As Table In report.Database.Tables
                element.AppendChild(xml.CreateElement("Table")).Attributes.Append(NewAttribute(xml, "location", tbl.Location))
            Next
            For Each fld As FormulaFieldDefinition In report.DataDefinition.FormulaFields
                Dim child = element.AppendChild(xml.CreateElement("Formula"))
                child.Attributes.Append(NewAttribute(xml, "name", fld.Name))
                child.Attributes.Append(NewAttribute(xml, "text", fld.Text))
            Next
            For Each par As ParameterField In report.ParameterFields
                Dim child = element.AppendChild(xml.CreateElement("Parameter"))
                child.Attributes.Append(NewAttribute(xml, "name", par.Name))
                child.Attributes.Append(NewAttribute(xml, "prompt", par.PromptText))
                child.Attributes.Append(NewAttribute(xml, "optional", If(par.IsOptionalPrompt, "true", "false")))
                child.Attributes.Append(NewAttribute(xml, "valueKind", par.ParameterValueType.ToString()))
            Next
            For Each subReport As ReportDocument In report.Subreports
                element.AppendChild(WriteDefinition(subReport, xml.CreateElement("Subreport")))
            Next
            Return element
        End Function

        Private Shared Function NewAttribute(xml As XmlDocument, name As String, value As String) As XmlAttribute
            Dim attr As XmlAttribute = xml.CreateAttribute(name)
            attr.Value = value
            Return attr
        End Function

    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Tables()
    End Class

    Public Class Tables
        Inherits List(Of Table)
    End Class

    Public Class Table
        Private _logOnInfo As New TableLogOnInfo()

        Public Property Location As String

        Public ReadOnly Property LogOnInfo As TableLogOnInfo
            Get
                Return _logOnInfo
            End Get
        End Property

        ''' <summary>
        ''' This stub only replaces the stored object, whereas Crystal applies the logon info to the
        ''' table's data connection.
        ''' </summary>
        Public Sub ApplyLogOnInfo(logOnInfo As TableLogOnInfo)
            _logOnInfo = logOnInfo
        End Sub
    End Class

    Public Class DataDefinition
        Public ReadOnly Property FormulaFields As New List(Of FormulaFieldDefinition)
    End Class

    Public Class FormulaFieldDefinition
        Public Property Name As String
        Public Property Text As String
        Public ReadOnly Property Kind As FieldKind = FieldKind.FormulaField
        Public ReadOnly Property ValueType As FieldValueType = FieldValueType.StringField
    End Class

    Public Class ReportOptions
        Public Property EnableSaveDataWithReport As Boolean
    End Class

    Public Class SummaryInfo
        Public Property ReportTitle As String
    End Class

    Public Class PrintOptions
        Public Property PrinterName As String
        Public ReadOnly Property PageMargins As PageMargins

        Public Sub ApplyPageMargins(margins As PageMargins)
            _PageMargins = margins
        End Sub

        Public Sub CopyFrom(printer As PrinterSettings, page As PageSettings)
            Throw ReportDocument.NotRendered()
        End Sub
    End Class

    Public Class FormatEngine
        Private ReadOnly _report As ReportDocument

        Friend Sub New(report As ReportDocument)
            _report = report
        End Sub

        Public ReadOnly Property PrintOptions As PrintOptions
            Get
                Return _report.PrintOptions
            End Get
        End Property

        Public Function GetLastPageNumber(reqContext As ReportPageRequestContext) As Integer
            Throw ReportDocument.NotRendered()
        End Function
    End Class

End Namespace
