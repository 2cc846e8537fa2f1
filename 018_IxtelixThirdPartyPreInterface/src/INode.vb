''' <summary>
''' Basis Knoten mit unterknoten.
''' </summary>
Public Interface INode
    ''' <summary>
    ''' Eindeutige Identifizierung des Knotens
    ''' </summary>
    Property Id As String

    ''' <summary>
    ''' Parentnode
    ''' </summary>
    Property Parent As INode

    ''' <summary>
    ''' Liste von Unterknoten. Direkte Kind-Knoten.
    ''' </summary>
    ReadOnly Property DirectChildren As Global.Ixtelix.ThirdParty.PreInterface.NotifyList(Of INode)

    ''' <summary>
    ''' Liste von allen Unterknoten, enthält auch die Unterknoten der Kind-Knoten.
    ''' </summary>
    ReadOnly Property AllChildren As List(Of INode)
End Interface
