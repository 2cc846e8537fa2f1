' Holds the parameter-type rows as a typed table that is loaded through its base class with a
' report server manager. The lookup helpers scan the loaded rows in order and take the first
' match. They return Nothing when the table is empty or nothing matches. VarNameCollection caches
' the output of ToStringList on first read. The constructors pass their arguments to the base
' class, using AppVarName as the sort when none is given.
Imports System.ComponentModel

<Ixtelix.Data.EntityClassMetadataAttribute(TableName:="tblASParameterTypes", DataTableName:="ParameterTypes", ConflictOption:=System.Data.ConflictOption.OverwriteChanges, FilteringOnServer:=False, DefaultSort:="AppVarName")>
<DisplayName("Parametertypen")>
<Description("Tabelle: tblASParameterTypes. Keeps all possible types of parameters and there naming e.g @man;DropDwon manuell, etc." & vbTab & " This table doesent hav to be shown in the front end !!!")>
<Ixtelix.Data.GridEditable(True)>
Public Class ParameterTypes
  Inherits Dal.Table(Of ParameterType, ReportServerManager)

  ''' <summary>
  ''' Names are compared case-insensitively under the current culture. A blank or whitespace name
  ''' returns Nothing without scanning the rows. If names repeat, the first row wins.
  ''' </summary>
  Public Function Find(appVarName As String) As ParameterType
    If String.IsNullOrWhiteSpace(appVarName) Then Return Nothing
    If Me.Count = 0 Then Return Nothing
    Return Me.Where(Function(itm) String.Equals(itm.AppVarName, appVarName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault
  End Function

  ''' <summary>
  ''' Rows match only when both their ParType and their AppType, converted to the enums, equal the
  ''' arguments. In a Guid function, Return Nothing yields the Guid default value, so an empty table
  ''' and a missing row give the same result.
  ''' </summary>
  Public Function GetKeyByParTypeAndAppType(parType As ParType, appType As AppType) As Guid
    If Me.Count = 0 Then Return Nothing
    Dim parTypeObj = Me.Where(Function(itm) CType(itm.ParType, ParType) = parType And CType(itm.AppType, AppType) = appType).FirstOrDefault
    If parTypeObj Is Nothing Then Return Nothing
    Return parTypeObj.Key
  End Function

  Private _varNameCollection As Collections.ObjectModel.Collection(Of String)
  Public ReadOnly Property VarNameCollection As Collections.ObjectModel.Collection(Of String)
    Get
      ' The list is built once and kept, so rows added or changed later do not show up in it.
      If _varNameCollection Is Nothing Then
        _varNameCollection = ToStringList()
      End If
      Return _varNameCollection
    End Get
  End Property

  Public Function ToStringList() As Collections.ObjectModel.Collection(Of String)
    If Me.Count = 0 Then Return New Collections.ObjectModel.Collection(Of String)
    ' Only rows of kind Variable are listed, sorted by AppVarName. An empty table gives an
    ' empty collection, never Nothing.
    Return New Collections.ObjectModel.Collection(Of String)(Me.Where(Function(itm) CType(itm.ParType, ParType) = ParType.Variable).OrderBy(Function(itm) itm.AppVarName).Select(Function(itm) itm.AppVarName).ToList)
  End Function
#Region "Erzeugung in verschiedenen Überladungen"
  Friend Sub New(manager As ReportServerManager)
    MyBase.New(manager)
  End Sub
  Friend Sub New(manager As ReportServerManager, noLoadData As Boolean)
    MyBase.New(manager, noLoadData)
  End Sub
  Friend Sub New(manager As ReportServerManager, filterExpression As String, sort As String)
    ' Nothing goes to the base class in place of a list source.
    MyBase.New(manager, Nothing, filterExpression, sort)
  End Sub
  Friend Sub New(manager As ReportServerManager, filterExpression As String)
    MyBase.New(manager, Nothing, filterExpression, "AppVarName")
  End Sub
  Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of ParameterType)), sort As String, sourceList As ParameterTypes)
    MyBase.New(manager, getList, sort, sourceList)
  End Sub
  Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of ParameterType)), sourceList As ParameterTypes)
    MyBase.New(manager, getList, "AppVarName", sourceList)
  End Sub
#End Region

#Region "Properties"
  ''' <summary>
  ''' Obsolete with False produces a compiler warning rather than an error, and the property returns
  ''' the same object as Manager.
  ''' </summary>
  <[ReadOnly](True)>
  <Browsable(False)>
  <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf & _
            "Please use the ""Manager"" property from now on!", False)>
  Public ReadOnly Property ReportServerManager As ReportServerManager
    Get
      Return Me.Manager
    End Get
  End Property
#End Region

#Region "ItemByPk"
  Public Function ItemByPk(key As System.Guid) As ParameterType
    If Me.Count <= 0 Then Return Nothing
    Return Me.Where(Function(itm) Object.Equals(itm.Key, key)).FirstOrDefault
  End Function
  ''' <summary>
  ''' Unlike Find, the name match here is exact and case-sensitive, and the row must also have the
  ''' same AppType.
  ''' </summary>
  Public Function ItemByUk(appVarName As String, appType As Integer) As ParameterType
    If Me.Count <= 0 Then Return Nothing
    Return Me.Where(Function(itm) Object.Equals(itm.AppVarName, appVarName) And Object.Equals(itm.AppType, appType)).FirstOrDefault
  End Function
#End Region

End Class
