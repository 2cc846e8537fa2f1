#If Not Net20 OrElse Net30 OrElse Net35
Imports System.ComponentModel.DataAnnotations
#End If
Imports System.ComponentModel
Imports System.Data
Imports Ixtelix.Data
Imports Ixtelix.ReportServer.Dal

''' <summary>
''' The SQL views a report needs in the report-data database. CreateSqlViews (ViewsExtensions)
''' writes them there after the report is saved or imported.
''' </summary>
<EntityClassMetadata(TableName:="tblASViews",
   DataTableName:="Views", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False,
   DefaultSort:="Name")> _
<DisplayName("Views")>
<Description("Tabelle: tblASViews. Table keeping the sql views used by a report")>
<GridEditableAttribute(False)>
Public Class Views
   Inherits Table(Of View, ReportServerManager)

#Region "Constructors"
   ''' <summary>
   ''' This constructor takes no report, so no filter or parent is set. InsertItemCore then leaves
   ''' the ReportKey of inserted views unchanged.
   ''' </summary>
   Friend Sub New(ByVal manager As ReportServerManager)
      MyBase.New(manager)
   End Sub
   ''' <summary>
   ''' The noLoadData flag is only passed on to the base Table constructor.
   ''' </summary>
   Friend Sub New(ByVal manager As ReportServerManager, ByVal noLoadData As Boolean)
      MyBase.New(manager, noLoadData)
   End Sub

   ''' <summary>
   ''' The filter compares ReportKey with the text of the report's Guid and sorts by Name. Passing
   ''' Nothing for report fails at report.Key before the base constructor runs.
   ''' </summary>
   Friend Sub New(ByVal manager As ReportServerManager, ByVal report As Report)
      ' Same filter and parent handling as Tables and TextVars.
      MyBase.New(manager, Nothing, "([ReportKey] = '" & report.Key.ToString & "')", "Name")
      ' The report is stored as the parent under "Report", the same name the Report property reads
      ' back.
      SetParentObj(Of Report)("Report", report)
   End Sub
#End Region

   ''' <summary>
   ''' Report returns the parent set in the report constructor. With the other two constructors no
   ''' parent is set here.
   ''' </summary>
   Friend ReadOnly Property Report() As Report
      Get
         Return GetParentObj(Of Report)("Report")
      End Get
   End Property

   ''' <summary>
   ''' The item's ReportKey is set before the base insert, so a view added to a report's collection
   ''' always belongs to that report. A Nothing item, or a collection with no report, is passed on
   ''' unchanged.
   ''' </summary>
   Protected Overrides Sub InsertItemCore(index As Integer, item As View)
      If item IsNot Nothing AndAlso Report IsNot Nothing Then
         item.ReportKey = Report.Key
      End If
      MyBase.InsertItemCore(index, item)
   End Sub

End Class

''' <summary>
''' One row of tblASViews: the name and the SELECT statement of a SQL view.
''' </summary>
<EntityClassMetadata(TableName:="tblASViews",
   DataTableName:="Views", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False,
   DefaultSort:="Name")> _
<DisplayName("Views")>
<Description("Tabelle: tblASViews. Table keeping the sql views used by a report")>
<GridEditableAttribute(False)>
Public Class View
   Inherits DataRowObject(Of ReportServerManager)

   <DisplayName("Key")>
   <Description("Feld: Key. <caption=Key> <fielduse=hidden> <prompt=> <sort=1>")>
   <EntityMemberMetadata(FieldName:="Key", Usage:=Usage.System, NoSearch:=True, NoFilter:=True, IsPrimaryKey:=True),
     Display(Name:="Key", ShortName:="Key", Order:=1, AutoGenerateField:=False, AutoGenerateFilter:=False),
     Editable(True), Browsable(False)>
   Public ReadOnly Property Key() As Guid
      Get
         Return GetRowValue(Of Guid)("Key")
      End Get
   End Property

   ''' <summary>
   ''' ReportKey is the foreign key to tblASReports.Key and is not editable in the UI. It is the
   ''' field the report constructor filters on.
   ''' </summary>
   <DisplayName("Report")>
   <Description("Feld: ReportKey. Key to tblreports <caption=Report> <fielduse=hidden> <prompt=> <sort=2>")>
   <EntityMemberMetadata(FieldName:="ReportKey", IsForeignKey:=True, PkTableName:="tblASReports", PkFieldName:="Key", Usage:=Usage.System, NoSearch:=True, NoFilter:=True),
     Display(Name:="Report", ShortName:="Report", Order:=2, AutoGenerateField:=False, AutoGenerateFilter:=False),
     Editable(False), Browsable(False)>
   Public Property ReportKey() As Guid
      Get
         Return GetRowValue(Of Guid)("ReportKey")
      End Get
      Set(ByVal value As Guid)
         SetRowValue(Of Guid)("ReportKey", value)
      End Set
   End Property

   ''' <summary>
   ''' Name is the name of the view in the database and the collection's sort key, limited to 100
   ''' characters.
   ''' </summary>
   <DisplayName("Name")>
   <Description("Feld: Name. name of the view in the database <caption=Name> <fielduse=edit> <prompt=Name> <sort=3>")>
   <EntityMemberMetadata(FieldName:="Name", Usage:=Usage.Edit, MaxLength:=100),
     Display(Name:="Name", ShortName:="Name", Prompt:="Name", Order:=3, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(True), Browsable(True)>
   Public Property Name() As String
      Get
         Return GetRowValue(Of String)("Name", "")
      End Get
      Set(ByVal value As String)
         SetRowValue(Of String)("Name", value)
      End Set
   End Property

   ''' <summary>
   ''' Statement holds the view's SELECT, limited to 8000 characters by the metadata.
   ''' </summary>
   <DisplayName("Statement")>
   <Description("Feld: Statement. the select statement of the view <caption=Statement> <fielduse=edit> <prompt=Statement> <sort=4>")>
   <EntityMemberMetadata(FieldName:="Statement", Usage:=Usage.Edit, MaxLength:=8000),
     Display(Name:="Statement", ShortName:="Statement", Prompt:="Statement", Order:=4, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(True), Browsable(True)>
   Public Property Statement() As String
      Get
         Return GetRowValue(Of String)("Statement", "")
      End Get
      Set(ByVal value As String)
         SetRowValue(Of String)("Statement", value)
      End Set
   End Property

   <DisplayName("Typ")>
   <Description("Feld: Type. always 1 <caption=Typ> <fielduse=view> <prompt=Typ> <sort=5>")>
   <EntityMemberMetadata(FieldName:="Type", Usage:=Usage.View),
     Display(Name:="Typ", ShortName:="Typ", Prompt:="Typ", Order:=5, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(False), Browsable(True)>
   Public Property Type() As Integer
      Get
         ' The getter falls back to 1. The field is view-only in the UI but has a public setter.
         Return GetRowValue(Of Integer)("Type", 1)
      End Get
      Set(ByVal value As Integer)
         SetRowValue(Of Integer)("Type", value)
      End Set
   End Property

   ''' <summary>
   ''' Lists show a view by its Name.
   ''' </summary>
   Public Overrides Function ToString() As String
      Return Name
   End Function

   ''' <summary>
   ''' Validating always returns True, so neither Name nor Statement is checked before saving.
   ''' </summary>
   Protected Overrides Function Validating() As Boolean
      Return True
   End Function

   Protected Overrides Function DeleteReferenceData() As Boolean
      Return True
   End Function

   Protected Overrides Function SaveReferenceData() As Boolean
      Return True
   End Function

End Class
