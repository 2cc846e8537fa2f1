#If Not Net20 OrElse Net30 OrElse Net35
Imports System.ComponentModel.DataAnnotations
#End If
Imports System.ComponentModel
Imports System.Data
Imports Ixtelix.Data
Imports Ixtelix.ReportServer.Dal

''' <summary>
''' The export settings each user keeps for a report (Report.ExportSettings outside admin mode).
''' </summary>
<EntityClassMetadata(TableName:="tblASCustReportSettings",
   DataTableName:="CustReportSettings", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False)> _
<DisplayName("Customized Reportsettings")>
<Description("Tabelle: tblASCustReportSettings. Table keeping the export settings of a report for each user")>
<GridEditableAttribute(False)>
Friend Class CustReportSettings
   Inherits Table(Of CustReportSetting, ReportServerManager)

#Region "Constructors"
   ''' <summary>
   ''' No filter and no parent report is set here.
   ''' </summary>
   Friend Sub New(ByVal manager As ReportServerManager)
      MyBase.New(manager)
   End Sub
   ''' <summary>
   ''' noLoadData is passed on to the base Table constructor.
   ''' </summary>
   Friend Sub New(ByVal manager As ReportServerManager, ByVal noLoadData As Boolean)
      MyBase.New(manager, noLoadData)
   End Sub

   ''' <summary>
   ''' Keeps only the settings of one report: the Guid's text is quoted so the filter compares
   ''' strings, as in ([ReportKey] = '&lt;key&gt;'); report must not be Nothing, since report.Key is
   ''' read first.
   ''' </summary>
   Friend Sub New(ByVal manager As ReportServerManager, ByVal report As Report)
      ' Same filter and parent handling as Tables and TextVars.
      MyBase.New(manager, Nothing, "([ReportKey] = '" & report.Key.ToString & "')", "")
      ' Stored under the name "Report"; the Report property reads it back under the same name, so
      ' both strings must stay equal.
      SetParentObj(Of Report)("Report", report)
   End Sub
#End Region

   Friend ReadOnly Property Report() As Report
      Get
         ' Used by InsertItemCore to stamp new rows with the report's key.
         Return GetParentObj(Of Report)("Report")
      End Get
   End Property

   Protected Overrides Sub InsertItemCore(index As Integer, item As CustReportSetting)
      ' Both checks let a Nothing item, or an item in a table without a parent report, go to the
      ' base insert unchanged.
      If item IsNot Nothing AndAlso Report IsNot Nothing Then
         ' Set before the base insert, so a setting added to a report's list is tied to that
         ' report by its foreign key even if the caller never set ReportKey.
         item.ReportKey = Report.Key
      End If
      MyBase.InsertItemCore(index, item)
   End Sub

End Class

''' <summary>
''' One row of tblASCustReportSettings: the export settings of one user (UserIs) for one report.
''' </summary>
<EntityClassMetadata(TableName:="tblASCustReportSettings",
   DataTableName:="CustReportSettings", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False)> _
<DisplayName("Customized Reportsettings")>
<Description("Tabelle: tblASCustReportSettings. Table keeping the export settings of a report for each user")>
<GridEditableAttribute(False)>
Friend Class CustReportSetting
   Inherits DataRowObject(Of ReportServerManager)
   Implements IExportSettings

   ''' <summary>
   ''' Primary key; read-only here, no setter writes it.
   ''' </summary>
   <EntityMemberMetadata(FieldName:="Key", Usage:=Usage.System, NoSearch:=True, NoFilter:=True, IsPrimaryKey:=True)>
   Public ReadOnly Property Key() As Guid
      Get
         Return GetRowValue(Of Guid)("Key")
      End Get
   End Property

   ''' <summary>
   ''' Foreign key to tblASReports.Key; InsertItemCore fills it for tables built with a report.
   ''' </summary>
   <EntityMemberMetadata(FieldName:="ReportKey", IsForeignKey:=True, PkTableName:="tblASReports", PkFieldName:="Key", Usage:=Usage.System, NoSearch:=True, NoFilter:=True)>
   Public Property ReportKey() As Guid
      Get
         Return GetRowValue(Of Guid)("ReportKey")
      End Get
      Set(ByVal value As Guid)
         SetRowValue(Of Guid)("ReportKey", value)
      End Set
   End Property

   ''' <summary>
   ''' The user the settings belong to, at most 50 characters; GetRowValue is given "" as the
   ''' fallback value.
   ''' </summary>
   <EntityMemberMetadata(FieldName:="UserIs", Usage:=Usage.System, MaxLength:=50)>
   Public Property UserIs() As String
      Get
         Return GetRowValue(Of String)("UserIs", "")
      End Get
      Set(ByVal value As String)
         SetRowValue(Of String)("UserIs", value)
      End Set
   End Property

   ' The export columns have the names, lengths and defaults of the same columns in tblASReports.
   <EntityMemberMetadata(FieldName:="ExportPath", MaxLength:=250)>
   Public Property ExportPath As String Implements IExportSettings.ExportPath
      Get
         Return GetRowValue(Of String)("ExportPath", "")
      End Get
      Set(value As String)
         SetRowValue(Of String)("ExportPath", value)
      End Set
   End Property

   <EntityMemberMetadata(FieldName:="ExportFileName", MaxLength:=50)>
   Public Property ExportFileName As String Implements IExportSettings.ExportFileName
      Get
         Return GetRowValue(Of String)("ExportFileName", "")
      End Get
      Set(value As String)
         SetRowValue(Of String)("ExportFileName", value)
      End Set
   End Property

   <EntityMemberMetadata(FieldName:="ExportAddDatePrefix")>
   Public Property ExportAddDatePrefix As Boolean Implements IExportSettings.ExportAddDatePrefix
      Get
         ' GetRowValue is given True as the fallback value.
         Return GetRowValue(Of Boolean)("ExportAddDatePrefix", True)
      End Get
      Set(value As Boolean)
         SetRowValue(Of Boolean)("ExportAddDatePrefix", value)
      End Set
   End Property

   <EntityMemberMetadata(FieldName:="ExportPrefixDateFormat", MaxLength:=25)>
   Public Property ExportPrefixDateFormat As String Implements IExportSettings.ExportPrefixDateFormat
      Get
         ' Fallback format yyyyMMdd_HHmm: four-digit year, month, day, an underscore, then 24-hour
         ' hour and minute, 13 characters in all, within the MaxLength of 25.
         Return GetRowValue(Of String)("ExportPrefixDateFormat", "yyyyMMdd_HHmm")
      End Get
      Set(value As String)
         SetRowValue(Of String)("ExportPrefixDateFormat", value)
      End Set
   End Property

   <EntityMemberMetadata(FieldName:="ExportAutoOpen")>
   Public Property ExportAutoOpen As Boolean Implements IExportSettings.ExportAutoOpen
      Get
         ' GetRowValue is given True as the fallback value.
         Return GetRowValue(Of Boolean)("ExportAutoOpen", True)
      End Get
      Set(value As Boolean)
         SetRowValue(Of Boolean)("ExportAutoOpen", value)
      End Set
   End Property

   <EntityMemberMetadata(FieldName:="ExportOpenWith", MaxLength:=255)>
   Public Property ExportOpenWith As String Implements IExportSettings.ExportOpenWith
      Get
         Return GetRowValue(Of String)("ExportOpenWith", "")
      End Get
      Set(value As String)
         SetRowValue(Of String)("ExportOpenWith", value)
      End Set
   End Property

   ''' <summary>
   ''' Accepts every row with no checks of its own.
   ''' </summary>
   Protected Overrides Function Validating() As Boolean
      Return True
   End Function

   ''' <summary>
   ''' Nothing else to delete along with a setting; reports success.
   ''' </summary>
   Protected Overrides Function DeleteReferenceData() As Boolean
      Return True
   End Function

   ''' <summary>
   ''' No linked data to save; reports success.
   ''' </summary>
   Protected Overrides Function SaveReferenceData() As Boolean
      Return True
   End Function

End Class
