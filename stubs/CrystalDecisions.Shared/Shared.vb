' A stand-in for CrystalDecisions.Shared (SAP Crystal Reports runtime), which is not to be had
' here. It holds only the types and members that the report server parts (005, 006, 026) use;
' nothing is rendered. Enum values follow Crystal where callers store them (ParameterValueKind).

Namespace CrystalDecisions.Shared

    ''' <summary>Logon data that a report table uses to reach its database.</summary>
    Public Class ConnectionInfo
        Public Property ServerName As String
        Public Property DatabaseName As String
        Public Property UserID As String
        Public Property Password As String
        Public Property IntegratedSecurity As Boolean
        Public Property Type As ConnectionInfoType
    End Class

    Public Enum ConnectionInfoType
        CRQE
    End Enum

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo()
    End Class

    ''' <summary>A parameter of a report definition.</summary>
    Public Class ParameterField
        Public Property Name As String
        Public Property PromptText As String
        Public Property IsOptionalPrompt As Boolean
        Public Property ReportParameterType As ParameterType = ParameterType.ReportParameter
        Public Property ParameterValueType As ParameterValueKind
    End Class

    Public Enum ParameterType
        ReportParameter
    End Enum

    ''' <summary>Value kinds of a parameter; the numbers are stored in tblASParameters.ParCrType.</summary>
    Public Enum ParameterValueKind
        NumberParameter = 0
        CurrencyParameter = 1
        BooleanParameter = 2
        DateParameter = 3
        StringParameter = 4
        DateTimeParameter = 5
        TimeParameter = 6
    End Enum

    Public Enum FieldKind
        FormulaField
    End Enum

    Public Enum FieldValueType
        StringField
    End Enum

    Public Enum ExportFormatType
        WordForWindows
        PortableDocFormat
        CharacterSeparatedValues
        TabSeperatedText
    End Enum

    Public Enum ExportDestinationType
        DiskFile
    End Enum

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    Public Class ExportOptions
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportDestinationOptions As Object
        Public Property ExportFormatType As ExportFormatType
    End Class

    ''' <summary>Page margins in twips.</summary>
    Public Structure PageMargins
        Public leftMargin As Integer
        Public topMargin As Integer
        Public rightMargin As Integer
        Public bottomMargin As Integer
    End Structure

    Public Class ReportPageRequestContext
    End Class

End Namespace
