' Maps table tblASTables in two classes: Tables, a list of Table rows sorted by TableName, and
' Table, a single row. Tables uses the same constructor pattern as other report-bound lists. The
' report overload filters on ReportKey and keeps the report as parent so that inserted rows
' receive its key. Table reads and writes its fields through GetRowValue and SetRowValue, using a
' fallback value where one is given. It resolves its Report relation on first access. It also
' caches the manager's database table names on first access.
#If Not Net20 OrElse Net30 OrElse Net35
Imports System.ComponentModel.DataAnnotations
#End If
Imports System.ComponentModel
Imports System.Data
Imports Ixtelix.Data
Imports System.Linq
Imports System.Collections.ObjectModel
Imports Ixtelix.ReportServer.Dal

#Region "Rule"
#Region "Source"
#End Region
#End Region

<EntityClassMetadata(TableName:="tblASTables",
   DataTableName:="Tables", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False,
   DefaultSort:="TableName")> _
<DisplayName("Tabellenverwendung")>
<Description("Tabelle: tblASTables. Tabel keeping all tables names used in a report with additional table added")>
<GridEditableAttribute(False)>
Public Class Tables
   Inherits Table(Of Table, ReportServerManager)

#Region "Rule"
#Region "DataTableRule"
#End Region
#End Region

#Region "Constructors"
   Friend Sub New(ByVal manager As ReportServerManager)
      MyBase.New(manager)
   End Sub
   Friend Sub New(ByVal manager As ReportServerManager, ByVal noLoadData As Boolean)
      MyBase.New(manager, noLoadData)
   End Sub
   Friend Sub New(ByVal manager As ReportServerManager, ByVal filterExpression As String, ByVal sort As String)
      MyBase.New(manager, Nothing, filterExpression, sort)
   End Sub

   ''' <summary>
   ''' Overloads without a sort argument use "TableName", matching DefaultSort in the metadata.
   ''' </summary>
   Friend Sub New(ByVal manager As ReportServerManager, ByVal filterExpression As String)
      MyBase.New(manager, Nothing, filterExpression, "TableName")
   End Sub

   Friend Sub New(ByVal manager As ReportServerManager, ByVal getList As Func(Of IEnumerable(Of Table)), ByVal sort As String, ByVal sourceList As Tables)
      MyBase.New(manager, getList, sort, sourceList)
   End Sub
   Friend Sub New(ByVal manager As ReportServerManager, ByVal getList As Func(Of IEnumerable(Of Table)), ByVal sourceList As Tables)
      MyBase.New(manager, getList, "TableName", sourceList)
   End Sub

   ''' <summary>
   ''' report must not be Nothing because its Key is read at once; the filter takes the form
   ''' "([ReportKey] = 'k')", and the stored parent drives the Report property and InsertItemCore.
   ''' </summary>
   Friend Sub New(ByVal manager As ReportServerManager, ByVal report As Report)
      MyBase.New(manager, Nothing, "([ReportKey] = '" & report.Key.ToString & "')", "TableName")

      SetParentObj(Of Report)("Report", report)
   End Sub

#End Region

   ''' <summary>
   ''' Within this class only the report constructor stores a parent under this name.
   ''' </summary>
   Friend ReadOnly Property Report() As Report
      Get
         Return GetParentObj(Of Report)("Report")
      End Get
   End Property

#Region "Properties"

   <Obsolete("Bitte verwenden Sie ab sofort das Property " & Chr(34) & "Manager" & Chr(34) & "!" & ChrW(13) + ChrW(10) & "Please use the " & Chr(34) & "Manager" & Chr(34) & " property from now on!")>
   <ComponentModel.Browsable(False), ComponentModel.ReadOnly(True)>
   Public ReadOnly Property ReportServerManager() As ReportServerManager
      Get
         Return Manager
      End Get
   End Property


   ''' <summary>
   ''' Returns Nothing for an empty list; otherwise the first row whose Key equals key, or Nothing.
   ''' </summary>
   Public Function ItemByPk(ByVal key As Guid) As Table
      Return If(Count <= 0, Nothing, Where(Function(itm) Equals(itm.Key, key)).FirstOrDefault())
   End Function

#End Region

#Region "Base Overrides"
   ''' <summary>
   ''' New rows take the owning report's key so they satisfy the ReportKey filter; Nothing items,
   ''' and lists built without a report, pass through untouched.
   ''' </summary>
   Protected Overrides Sub InsertItemCore(index As Integer, item As Table)
      If item IsNot Nothing AndAlso Report IsNot Nothing Then
         item.ReportKey = Report.Key
      End If
      MyBase.InsertItemCore(index, item)
   End Sub

#End Region


   ''' <summary>
   ''' Case-insensitive comparison under the current culture, so "Orders" and "ORDERS" count as the
   ''' same name; returns True on the first match.
   ''' </summary>
   Public Function Exists(ByVal tableName As String) As Boolean
      If Count = 0 Then
         Return False
      ElseIf Where(Function(itm) String.Equals(itm.TableName, tableName, StringComparison.CurrentCultureIgnoreCase)).Count > 0 Then
         Return True
      End If
      Return False
   End Function

End Class

#Region "Table"

<EntityClassMetadata(TableName:="tblASTables",
   DataTableName:="Tables", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False,
   DefaultSort:="TableName")> _
<DisplayName("Tabellenverwendung")>
<Description("Tabelle: tblASTables. Tabel keeping all tables names used in a report with additional table added")>
<GridEditableAttribute(False)>
Public Class Table
   Inherits DataRowObject(Of ReportServerManager)

   ''' <summary>
   ''' Holds the result of Manager.GetDBTables once DBTables has loaded it.
   ''' </summary>
   Private _dbTables As ObservableCollection(Of String)

#Region "Constructors"
#Region "DataRowRule"
#End Region
#End Region

#Region "DataRows"

#Region "Key"

   <DisplayName("Key")>
   <Description("Feld: Key. <caption=Key> <fielduse=hidden> <prompt=> <sort=1>")>
   <EntityMemberMetadata(FieldName:="Key", Usage:=Usage.System + Usage.View Or Usage.Edit, NoSearch:=True, NoFilter:=True, IsPrimaryKey:=True),
     Display(Name:="Key", ShortName:="Key", Order:=1, AutoGenerateField:=False, AutoGenerateFilter:=False),
     Editable(True), Browsable(False)>
   Public ReadOnly Property Key() As Guid
      Get
         ' The primary key has no setter here; its value comes only from the underlying row.
         Return GetRowValue(Of Guid)("Key")
      End Get
   End Property

#End Region

#Region "ReportKey"

   <DisplayName("Report")>
   <Description("Feld: ReportKey. Key to tblreports <caption=Report> <fielduse=hidden> <prompt=> <sort=2>")>
   <EntityMemberMetadata(FieldName:="ReportKey", IsForeignKey:=True, PkTableName:="tblASReports", PkFieldName:="Key", Usage:=Usage.System + Usage.View Or Usage.Edit, NoSearch:=True, NoFilter:=True),
     Display(Name:="Report", ShortName:="Report", Description:="Key to tblreports", AutoGenerateField:=False, AutoGenerateFilter:=False),
     Editable(False), Browsable(False)>
   Public Property ReportKey() As Guid
      Get
         Return GetRowValue(Of Guid)("ReportKey")
      End Get
      Set(ByVal value As Guid)
         ' Passes the relation name "Report" along with the value, which ties this field to the
         ' Report property below.
         SetRowValue(Of Guid)("ReportKey", value, "Report")
      End Set
   End Property

   <DisplayName("Report")>
   <Description("Feld: ReportKey. Key to tblreports <caption=Report> <fielduse=hidden> <prompt=> <sort=2>")>
   <EntityMemberMetadata(FieldName:="ReportKey", IsForeignKey:=True, PkTableName:="tblASReports", PkFieldName:="Key", Usage:=Usage.System + Usage.View Or Usage.Edit, NoSearch:=True, NoFilter:=True),
     Display(Name:="Report", ShortName:="Report", Description:="Key to tblreports", Order:=2, AutoGenerateField:=False, AutoGenerateFilter:=False),
     Editable(True), Browsable(True)>
   Public ReadOnly Property Report() As Report
      Get
         ' If no related report is held yet, it is looked up among Manager.Reports by Key =
         ' ReportKey and stored. Without a manager the result is Nothing. If the lookup finds
         ' nothing, whatever the store returns is passed on, and the next call looks up again.
         If GetRelObject(Of Report)("Report") Is Nothing Then
            If Manager Is Nothing Then
               Return Nothing
            Else
               SetRelObject("Report", Manager.Reports.FindItem("Key", ReportKey))
            End If
         End If
         Return GetRelObject(Of Report)("Report")
      End Get
   End Property

#End Region

#Region "TableType"

   <DisplayName("Tabellentyp")>
   <Description("Feld: TableType. always 1;for future use possibly 2=view, etc. <caption=Tabellentyp> <fielduse=View> <prompt=Tabelle oder View> <sort=3>")>
   <EntityMemberMetadata(FieldName:="TableType", Usage:=Usage.View + Usage.Edit),
     Display(Name:="Tabellentyp", ShortName:="Tabellentyp", Description:="always 1;for future use possibly 2=view, etc.", Prompt:="Tabelle oder View", Order:=3, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(False), Browsable(True)>
   Public Property TableType() As Integer
      Get
         ' Falls back to 0 when the row holds no value.
         Return GetRowValue(Of Integer)("TableType", 0)
      End Get
      Set(ByVal value As Integer)
         SetRowValue(Of Integer)("TableType", value)
      End Set
   End Property

#End Region

#Region "TableName"

   <DisplayName("Tabellenname")>
   <Description("Feld: TableName. actually always Tablename, in future possibly viewname, etc. <caption=Tabellenname> <fielduse=edit> <promptname der tabelle oder view=> <sort=4>")>
   <EntityMemberMetadata(FieldName:="TableName", Usage:=Usage.Edit, MaxLength:=100),
     Display(Name:="Tabellenname", ShortName:="Tabellenname", Description:="actually always Tablename, in future possibly viewname, etc.", Order:=4, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(True), Browsable(True)>
   Public Property TableName() As String
      Get
         ' The fallback spares ToString and callers a Nothing name when the row has no value.
         Return GetRowValue(Of String)("TableName", "")
      End Get
      Set(ByVal value As String)
         SetRowValue(Of String)("TableName", value)
      End Set
   End Property

#End Region

#Region "DateEdited"

   <DisplayName("Aenderungsdatum")>
   <Description("Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <sort=6>")>
   <EntityMemberMetadata(FieldName:="DateEdited", Usage:=Usage.View),
     Display(Name:="Aenderungsdatum", ShortName:="Aenderungsdatum", Prompt:="Aenderungsdatum", Order:=6, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(False), Browsable(True)>
   Public ReadOnly Property DateEdited() As Date
      Get
         ' Read-only, with a fixed fallback date used when the row holds no value.
         Return GetRowValue(Of Date)("DateEdited", New Date(1900, 1, 1))
      End Get
   End Property

#End Region

#Region "UserEdited"

   <DisplayName("Erfasser")>
   <Description("Feld: UserEdited. <caption=Erfasser> <fielduse=view> <prompt=Erfasser> <sort=7>")>
   <EntityMemberMetadata(FieldName:="UserEdited", Usage:=Usage.View, MaxLength:=25),
     Display(Name:="Erfasser", ShortName:="Erfasser", Prompt:="Erfasser", Order:=7, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(False), Browsable(True)>
   Public ReadOnly Property UserEdited() As String
      Get
         ' Read-only, and yields "sys" when the row has no value.
         Return GetRowValue(Of String)("UserEdited", "sys")
      End Get
   End Property

#End Region

#End Region

#Region "Properties"

   <Obsolete("Bitte verwenden Sie ab sofort das Property " & Chr(34) & "Manager" & Chr(34) & "!" & ChrW(13) + ChrW(10) & "Please use the " & Chr(34) & "Manager" & Chr(34) & " property from now on!")>
   <ComponentModel.Browsable(False), ComponentModel.ReadOnly(True)>
   Public ReadOnly Property ReportServerManager() As ReportServerManager
      Get
         Return Manager
      End Get
   End Property

   ''' <summary>
   ''' Returns the instance itself, so a binding can reach the whole row object through a property
   ''' path.
   ''' </summary>
   <ComponentModel.Browsable(True), ComponentModel.ReadOnly(True)>
   Public ReadOnly Property Myself() As Table
      Get
         Return Me
      End Get
   End Property


   ''' <summary>
   ''' Without a manager, each call returns a new empty collection that is not cached, so a later
   ''' call with a manager still loads. With a manager, the first call fetches the names and every
   ''' later call returns the same cached instance.
   ''' </summary>
   Public ReadOnly Property DBTables() As ObservableCollection(Of String)
      Get
         If Manager Is Nothing Then Return New ObservableCollection(Of String)

         If _dbTables Is Nothing Then
            _dbTables = Manager.GetDBTables
         End If

         Return _dbTables
      End Get
   End Property

#End Region

   ''' <summary>
   ''' The table name doubles as the display text, for example in lists and combo boxes.
   ''' </summary>
   Public Overrides Function ToString() As String
      Return TableName
   End Function

   ''' <summary>
   ''' Change events are switched off only while ShallowCopy runs, then the earlier setting is
   ''' restored rather than forced on, so a caller that had them off keeps them off.
   ''' </summary>
   Public Function DeepCopy() As Table
      Dim isChanged As Boolean = RaiseChangeEvents
      RaiseChangeEvents = False

      Dim obj As Table = ShallowCopy(Of Table)()

      RaiseChangeEvents = isChanged
      Return obj
   End Function

#Region "Validate"

   ''' <summary>
   ''' No row-level checks are made, so validation always passes.
   ''' </summary>
   Protected Overrides Function Validating() As Boolean
      Return True
   End Function


   ''' <summary>
   ''' Nothing dependent is removed; True reports success to the delete process.
   ''' </summary>
   Protected Overrides Function DeleteReferenceData() As Boolean
      Return True
   End Function

#End Region

   ''' <summary>
   ''' No dependent data is written; True lets the save continue.
   ''' </summary>
   Protected Overrides Function SaveReferenceData() As Boolean
      Return True
   End Function

End Class
#End Region
