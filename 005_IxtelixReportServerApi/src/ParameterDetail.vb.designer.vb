Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Imports Ixtelix.Data

Partial Public Class ParameterDetail

#Region "Parent Tables"

  ''' <summary>
  '''    ParameterDetail.Param : Parameter/Key=ParameterDetail.ParamKey)
  ''' </summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Parameter"),
  Description("Feld: ParamKey. <caption=Parameter> <fielduse=hidden> <prompt=> <sort=2>"),
  Display(Name:="Parameter", ShortName:="Parameter", Order:=2, AutoGenerateField:=False, AutoGenerateFilter:=False),
  EntityMemberMetadata(FieldName:="ParamKey", Usage:=Usage.Keyinvisible, NoSearch:=True, NoFilter:=True, IsForeignKey:=True, PkTableName:="tblASParameters", PkFieldName:="Key")>
  Public ReadOnly Property Param() As Parameter
    Get
      If GetRelObject(Of Parameter)(NameOf(Param)) Is Nothing AndAlso Manager Is Nothing Then Return Nothing
      If GetRelObject(Of Parameter)(NameOf(Param)) Is Nothing Then SetRelObject("Param", Manager.Parameters.FindItem(NameOf(Parameter.Key), ParamKey))
      Return GetRelObject(Of Parameter)(NameOf(Param))
    End Get
  End Property

#End Region

End Class
