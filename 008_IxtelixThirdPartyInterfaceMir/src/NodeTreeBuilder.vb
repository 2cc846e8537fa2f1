' Turns a flat list of Kontenplandef records into a tree under a fresh NPlanNode root. The public
' shared CreateTree wraps the list in a builder instance and runs the private CreateTree on it.
' Only records with zuordnung 3 or 4 are kept, sorted by pos. Each one has its typed properties
' filled from its raw fields, its counter definitions normalized, and its Parent set to another
' record or to the root.
Imports Ixtelix.ThirdParty.PreInterface

Public Class NodeTreeBuilder
  Private BezeichnungPattern As String = "(\d+) (.+)"
  Private listOfMirusNodes As IEnumerable(Of Kontenplandef)
  Private tree As NPlanNode

  Private Sub New(listOfNodes As IEnumerable(Of Kontenplandef))
    listOfMirusNodes = listOfNodes
  End Sub

  Private Function CreateTree() As NPlanNode
    ' For zuordnung values 1, 3, 4 and 7, only the 3 and 4 records remain, and they are then
    ' ordered by pos.
    Dim orderedListOfMirusNodes As List(Of Kontenplandef) = listOfMirusNodes.Where(Function(itm) itm.zuordnung = 3 OrElse itm.zuordnung = 4).OrderBy(Function(itm) itm.pos).ToList
    tree = New NPlanNode

    For Each x As Kontenplandef In orderedListOfMirusNodes

      ' oid becomes Id and is the key for parent and counter lookups, so an empty value stops the
      ' whole build.
      If String.IsNullOrWhiteSpace(x.oid) Then Throw New InvalidOperationException("oid darf nicht leer sein!")
      x.Id = x.oid

      x.Artung = GetArtung(x.art)

      x.Bezeichnung = x.bez
      x.Position = x.pos
      x.Zuweisung = x.zuordnung
      'Konto matchen
      If Not String.IsNullOrWhiteSpace(x.oidkonto) Then x.KontoOid = New Guid(x.oidkonto)
      x.KontoNumber = x.kontonr
      x.KontoBezeichnung = x.kontobez

      If x.Artung = NPlanArt.Zaehler Then
        ' Lookups run only against the filtered list, so a counter that refers to a record outside
        ' zuordnung 3 or 4 makes NormalizeCounterDefinition throw.
        x.ZaehlerDefinition = NormalizeCounterDefinition(x.zaehlerdef, orderedListOfMirusNodes)
      End If

      If Not String.IsNullOrWhiteSpace(x.oidparent) Then
        ' The parent must also be among the filtered records, or else the build stops with an
        ' exception.
        Dim realParent As Kontenplandef = orderedListOfMirusNodes.Where(Function(y) y.oid = x.oidparent).FirstOrDefault
        If realParent Is Nothing Then Throw New InvalidOperationException($"Parentnode mit der oid ""{x.oidparent}"" konnte nicht gefunden werden.")
        x.Parent = realParent
      Else
        ' Records with no oidparent hang directly under the root node.
        x.Parent = tree
      End If
    Next

    Return tree
  End Function

  Private Shared Function NormalizeCounterDefinition(counters As IEnumerable(Of Zaehlerdef), nodes As IEnumerable(Of Kontenplandef)) As List(Of NCounterDefinition)
    Dim result As New List(Of NCounterDefinition)
    For Each itm As Zaehlerdef In counters
      Dim correspondingNode As IKontenplanNode = Nothing
      If Not String.IsNullOrWhiteSpace(itm.oidkontoplandef) Then
        ' Matches oids ordinal and ignoring case; a counter with an empty oidkontoplandef gets
        ' Nothing as its node.
        correspondingNode = nodes.Where(Function(y) String.Equals(y.oid, itm.oidkontoplandef, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
        If correspondingNode Is Nothing Then Throw New InvalidOperationException($"Node mit oid ""{itm.oidkontoplandef}"" nicht gefunden.")
      End If
      ' CDbl parses with the current culture; an empty or blank constantvalue gives 0.
      Dim constant As Double = If(Not String.IsNullOrWhiteSpace(itm.constantvalue), CDbl(itm.constantvalue), 0)
      Dim pos As Integer = itm.pos
      Dim opera As NCounterOperation = GetOperator(itm.art)
      result.Add(New NCounterDefinition(correspondingNode, constant, pos, opera))
    Next
    Return result
  End Function

  Public Shared Function CreateTree(listOfNodes As IEnumerable(Of Kontenplandef)) As NPlanNode
    Dim builder As New NodeTreeBuilder(listOfNodes)
    Return builder.CreateTree()
  End Function

  ''' <summary>
  ''' 1 to 4 map to Summation, Subtraction, Multiplication and Division, so 2 gives Subtraction; any
  ''' other value gives None.
  ''' </summary>
  Private Shared Function GetOperator(art As Integer) As NCounterOperation
    Select Case art
      Case 1
        Return NCounterOperation.Summation
      Case 2
        Return NCounterOperation.Subtraction
      Case 3
        Return NCounterOperation.Multiplication
      Case 4
        Return NCounterOperation.Division
      Case Else
        Return NCounterOperation.None
    End Select
  End Function

  ''' <summary>
  ''' Both 3 and 4 give Zaehler, so both kinds get counter definitions; values outside 0 to 5 give
  ''' ToBeSet.
  ''' </summary>
  Private Shared Function GetArtung(art As Integer) As NPlanArt
    Select Case art
      Case 0
        Return NPlanArt.Gruppe
      Case 1
        Return NPlanArt.Summe
      Case 2
        Return NPlanArt.Ergebnis
      Case 3
        Return NPlanArt.Zaehler
      Case 4
        Return NPlanArt.Zaehler
      Case 5
        Return NPlanArt.Mieter
      Case Else
        Return NPlanArt.ToBeSet
    End Select
  End Function

End Class
