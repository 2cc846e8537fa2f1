' Wraps the rows of table tblASTextVars as a list of TextVar items, sorted by VarSort unless a
' caller passes another sort. Every constructor forwards to the Table base class. The report
' constructor also builds a ReportKey filter and stores the report as parent object;
' InsertItemCore later reads that parent to stamp its key on new items. Find and Exists look up
' variables by VarName without regard to case, while ItemByPk matches on the primary key.
#If Not Net20 OrElse Net30 OrElse Net35
Imports System.ComponentModel.DataAnnotations
#End If
Imports System.ComponentModel
Imports System.Data
Imports Ixtelix.Data
Imports System.Linq
Imports Ixtelix.ReportServer.Dal

#Region "Rule"
#Region "Source"
#End Region
#End Region

<EntityClassMetadata(TableName:="tblASTextVars",
   DataTableName:="TextVars", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False,
   DefaultSort:="VarSort")> _
<DisplayName("Textvariabeln")>
<Description("Tabelle: tblASTextVars. Table keeping all info to text vars")>
<GridEditableAttribute(False)>
Public Class TextVars
   Inherits Table(Of TextVar, ReportServerManager)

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
   ''' Overloads without a sort argument fall back to "VarSort", the same column named as
   ''' DefaultSort in the class metadata.
   ''' </summary>
   Friend Sub New(ByVal manager As ReportServerManager, ByVal filterExpression As String)
      MyBase.New(manager, Nothing, filterExpression, "VarSort")
   End Sub

   Friend Sub New(ByVal manager As ReportServerManager, ByVal getList As Func(Of IEnumerable(Of TextVar)), ByVal sort As String, ByVal sourceList As TextVars)
      MyBase.New(manager, getList, sort, sourceList)
   End Sub
   Friend Sub New(ByVal manager As ReportServerManager, ByVal getList As Func(Of IEnumerable(Of TextVar)), ByVal sourceList As TextVars)
      MyBase.New(manager, getList, "VarSort", sourceList)
   End Sub

   ''' <summary>
   ''' report is dereferenced before anything else, so it must not be Nothing; a key k yields the
   ''' filter "([ReportKey] = 'k')", and the parent stored under "Report" is what the Report
   ''' property and InsertItemCore read back.
   ''' </summary>
   Friend Sub New(ByVal manager As ReportServerManager, ByVal report As Report)
      MyBase.New(manager, Nothing, "([ReportKey] = '" & report.Key.ToString & "')", "VarSort")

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
   ''' The Count guard returns Nothing for an empty list; otherwise this gives the first item whose
   ''' Key equals key, or Nothing when none does.
   ''' </summary>
   Public Function ItemByPk(ByVal key As Guid) As TextVar
      Return If(Count <= 0, Nothing, Where(Function(itm) Equals(itm.Key, key)).FirstOrDefault())
   End Function

#End Region

#Region "Base Overrides"
   ''' <summary>
   ''' Stamping the owning report's key keeps items added later inside the constructor's ReportKey
   ''' filter; Nothing items and lists without a report go to the base insert unchanged.
   ''' </summary>
   Protected Overrides Sub InsertItemCore(index As Integer, item As TextVar)
      If item IsNot Nothing AndAlso Report IsNot Nothing Then
         item.ReportKey = Report.Key
      End If
      MyBase.InsertItemCore(index, item)
   End Sub

#End Region

   ''' <summary>
   ''' Comparison uses the current culture and ignores case, so "Name" and "NAME" match; if several
   ''' items match, the first in list order is returned, and Nothing if none matches.
   ''' </summary>
   Public Function Find(ByVal varName As String) As TextVar
      If Count = 0 Then
         Return Nothing
      Else
         Return (From itm In Me Where String.Equals(itm.VarName, varName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault
      End If
   End Function


   ''' <summary>
   ''' Uses the same comparison as Find and returns True as soon as at least one item matches.
   ''' </summary>
   Public Function Exists(ByVal varName As String) As Boolean
      If Count = 0 Then
         Return False
      ElseIf Where(Function(itm) String.Equals(itm.VarName, varName, StringComparison.CurrentCultureIgnoreCase)).Count > 0 Then
         Return True
      End If
      Return False
   End Function

End Class
