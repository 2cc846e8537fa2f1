#If Not Net20 OrElse Net30 OrElse Net35
Imports System.ComponentModel.DataAnnotations
#End If
Imports System.ComponentModel
Imports System.Data
Imports Ixtelix.Data

''' <summary>
''' One row of tblASTextVars: a text variable of a report (a "fl_t_" formula field) with the text
''' that is put into the formula when the report runs.
''' </summary>
<EntityClassMetadata(TableName:="tblASTextVars",
   DataTableName:="TextVars", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False,
   DefaultSort:="VarSort")> _
<DisplayName("Textvariabeln")>
<Description("Tabelle: tblASTextVars. Table keeping all info to text vars")>
<GridEditableAttribute(False)>
Public Class TextVar
   Inherits DataRowObject(Of ReportServerManager)

#Region "DataRows"

   ''' <summary>
   ''' Key is the primary key and has no setter, so nothing in this class assigns it; the metadata
   ''' keeps it out of search, filters and generated fields.
   ''' </summary>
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
   ''' ReportKey links the row to tblASReports.Key. It is not offered for editing, and a collection
   ''' bound to a report normally sets it, as Views.InsertItemCore does.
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
   ''' VarName names the formula field in the report and is limited to 100 characters by the
   ''' metadata. ToString returns it, so lists show the variable by its name.
   ''' </summary>
   <DisplayName("Variablenname")>
   <Description("Feld: VarName. name of the formula field in the report <caption=Variablenname> <fielduse=edit> <prompt=Variablenname> <sort=3>")>
   <EntityMemberMetadata(FieldName:="VarName", Usage:=Usage.Edit, MaxLength:=100),
     Display(Name:="Variablenname", ShortName:="Variablenname", Prompt:="Variablenname", Order:=3, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(True), Browsable(True)>
   Public Property VarName() As String
      Get
         Return GetRowValue(Of String)("VarName", "")
      End Get
      Set(ByVal value As String)
         SetRowValue(Of String)("VarName", value)
      End Set
   End Property

   ''' <summary>
   ''' VarSort is the class's DefaultSort, so the text variables of a report are listed in ascending
   ''' VarSort order.
   ''' </summary>
   <DisplayName("Sortierung")>
   <Description("Feld: VarSort. <caption=Sortierung> <fielduse=edit> <prompt=Sortierung> <sort=4>")>
   <EntityMemberMetadata(FieldName:="VarSort", Usage:=Usage.Edit),
     Display(Name:="Sortierung", ShortName:="Sortierung", Prompt:="Sortierung", Order:=4, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(True), Browsable(True)>
   Public Property VarSort() As Integer
      Get
         Return GetRowValue(Of Integer)("VarSort", 0)
      End Get
      Set(ByVal value As Integer)
         SetRowValue(Of Integer)("VarSort", value)
      End Set
   End Property

   ''' <summary>
   ''' DisplayText is the text that goes into the formula field, limited to 500 characters. Unlike
   ''' VarName, its value is not checked here, because Validating accepts every row.
   ''' </summary>
   <DisplayName("Text")>
   <Description("Feld: DisplayText. text put into the formula field <caption=Text> <fielduse=edit> <prompt=Text> <sort=5>")>
   <EntityMemberMetadata(FieldName:="DisplayText", Usage:=Usage.Edit, MaxLength:=500),
     Display(Name:="Text", ShortName:="Text", Prompt:="Text", Order:=5, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(True), Browsable(True)>
   Public Property DisplayText() As String
      Get
         Return GetRowValue(Of String)("DisplayText", "")
      End Get
      Set(ByVal value As String)
         SetRowValue(Of String)("DisplayText", value)
      End Set
   End Property

   ''' <summary>
   ''' DateEdited is view-only and has no setter. The getter passes 1 January 1900 as the fallback
   ''' date.
   ''' </summary>
   <DisplayName("Aenderungsdatum")>
   <Description("Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <sort=6>")>
   <EntityMemberMetadata(FieldName:="DateEdited", Usage:=Usage.View),
     Display(Name:="Aenderungsdatum", ShortName:="Aenderungsdatum", Prompt:="Aenderungsdatum", Order:=6, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(False), Browsable(True)>
   Public ReadOnly Property DateEdited() As Date
      Get
         Return GetRowValue(Of Date)("DateEdited", New Date(1900, 1, 1))
      End Get
   End Property

   ''' <summary>
   ''' UserEdited passes "sys" as its fallback and is at most 25 characters by the metadata.
   ''' </summary>
   <DisplayName("Erfasser")>
   <Description("Feld: UserEdited. <caption=Erfasser> <fielduse=view> <prompt=Erfasser> <sort=7>")>
   <EntityMemberMetadata(FieldName:="UserEdited", Usage:=Usage.View, MaxLength:=25),
     Display(Name:="Erfasser", ShortName:="Erfasser", Prompt:="Erfasser", Order:=7, AutoGenerateField:=True, AutoGenerateFilter:=True),
     Editable(False), Browsable(True)>
   Public ReadOnly Property UserEdited() As String
      Get
         Return GetRowValue(Of String)("UserEdited", "sys")
      End Get
   End Property

#End Region

   Public Overrides Function ToString() As String
      Return VarName
   End Function

   ''' <summary>
   ''' DeepCopy restores the previous value of RaiseChangeEvents rather than forcing it back on, so
   ''' a caller that had events switched off still has them off afterwards.
   ''' </summary>
   Public Function DeepCopy() As TextVar
      ' Same as Table.DeepCopy: no change notifications while copying.
      Dim isChanged As Boolean = RaiseChangeEvents
      RaiseChangeEvents = False

      Dim obj As TextVar = ShallowCopy(Of TextVar)()

      RaiseChangeEvents = isChanged
      Return obj
   End Function

   ''' <summary>
   ''' Validating always returns True, so no field check can stop a save of this row.
   ''' </summary>
   Protected Overrides Function Validating() As Boolean
      Return True
   End Function

   ''' <summary>
   ''' A text variable owns no dependent rows, so there is nothing to delete alongside it and
   ''' deletion always proceeds.
   ''' </summary>
   Protected Overrides Function DeleteReferenceData() As Boolean
      Return True
   End Function

   ''' <summary>
   ''' Likewise, there is no referenced data to save with the row, so saving always succeeds at this
   ''' step.
   ''' </summary>
   Protected Overrides Function SaveReferenceData() As Boolean
      Return True
   End Function

End Class
