Imports Ixtelix.ThirdParty.PreInterface

''' <summary>
''' A chart of accounts of a year (category kontenplan); hauptktoplan = 1 marks the main one.
''' </summary>
Public Class Kontenplan
  Public Property oid As String
  Public Property hauptktoplan As Integer
End Class

''' <summary>
''' One node of a chart of accounts (category kontenplandef). The JSON fields are the lower-case
''' names; NodeTreeBuilder copies them into the NPlanNode members. kontonr stands for the JSON field
''' here, so the node's own account number (KontoNr) is set through KontoNumber.
''' </summary>
Public Class Kontenplandef
  Inherits NPlanNode

  Public Property oid As String
  Public Property oidparent As String
  Public Property art As Integer
  Public Property bez As String
  Public Property pos As Integer
  Public Property zuordnung As Integer
  Public Property oidkonto As String
  Public Shadows Property kontonr As String
  Public Property kontobez As String
  Public Property zaehlerdef As List(Of Zaehlerdef)

  Public Property KontoNumber As String
    Get
      Return MyBase.KontoNr
    End Get
    Set(value As String)
      MyBase.KontoNr = value
    End Set
  End Property
End Class

''' <summary>
''' One term of a counter node: the node (oidkontoplandef) or a constant, and the operation (art 1 to
''' 4 for + - * /).
''' </summary>
Public Class Zaehlerdef
  Public Property oidkontoplandef As String
  Public Property constantvalue As String
  Public Property pos As Integer
  Public Property art As Integer
End Class
