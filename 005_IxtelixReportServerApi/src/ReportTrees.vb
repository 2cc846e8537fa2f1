' Holds the rows of table tblASReportTree as a tree of report groups, where each ReportTree node
' can own a child ReportTrees list filtered to its own key. Inserting into a child list copies the
' parent's father number, level, root and security onto the new node, draws a fresh node number
' from the manager and appends it after the highest sibling sort number. Move and SetCorrectlySort
' maintain NodeSortNbr, the order in which lists are sorted by default. SetCorrectlySort walks the
' whole tree depth-first through one shared counter, and it and Move save their changes through
' the inherited Save.
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Core
Imports Ixtelix.Data
Imports Ixtelix.Data.Core
Imports Ixtelix.ReportServer.Dal

<Ixtelix.Data.EntityClassMetadata(TableName:="tblASReportTree", DataTableName:="ReportTree", ConflictOption:=System.Data.ConflictOption.OverwriteChanges, FilteringOnServer:=False, DefaultSort:="NodeSortNbr")>
<System.ComponentModel.Description("Tabelle: tblASReportTree. Table keeping the treeviewstructur as well as the naming of the groups")>
<System.ComponentModel.DisplayName("Treeview")>
<Ixtelix.Data.GridEditable(False)>
Public Class ReportTrees
    Inherits Table(Of ReportTree, ReportServerManager)

    ''' <summary>
    ''' Builds the list for the manager without a filter, relying on the class metadata for the
    ''' default sort by NodeSortNbr.
    ''' </summary>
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
    ''' Same as the filter-and-sort overload, but fixes the sort to NodeSortNbr.
    ''' </summary>
    Friend Sub New(ByVal manager As ReportServerManager, ByVal filterExpression As String)
        MyBase.New(manager, Nothing, filterExpression, "NodeSortNbr")
    End Sub

    Friend Sub New(ByVal manager As ReportServerManager,
                   ByVal getList As Func(Of IEnumerable(Of ReportTree)),
                   ByVal sort As String,
                   ByVal sourceList As ReportTrees)

        MyBase.New(manager, getList, sort, sourceList)
    End Sub

    Friend Sub New(ByVal manager As ReportServerManager,
                   ByVal getList As Func(Of IEnumerable(Of ReportTree)),
                   ByVal sourceList As ReportTrees)

        MyBase.New(manager, getList, "NodeSortNbr", sourceList)
    End Sub

    ''' <summary>
    ''' Builds the child list of a node: the filter keeps only rows whose ParentNodeKey equals that
    ''' node's key, and the node is registered as ParentNode so that inserts can inherit its values.
    ''' </summary>
    Friend Sub New(ByVal manager As ReportServerManager, ByVal reportTree As ReportTree)
        MyBase.New(manager, Nothing, $"([ParentNodeKey] = '{reportTree.Key}')", "NodeSortNbr")
        SetParentObj("ParentNode", reportTree)
    End Sub


    ''' <summary>
    ''' Nothing for top-level lists; set only through the child-list constructor.
    ''' </summary>
    Friend ReadOnly Property ParentNode() As ReportTree
        Get
            Return GetParentObj(Of ReportTree)("ParentNode")
        End Get
    End Property

    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf &
              "Please use the ""Manager"" property from now on!")>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.ReadOnly(True)>
    Public ReadOnly Property ReportServerManager() As ReportServerManager
        Get
            Return MyBase.Manager
        End Get
    End Property

    ''' <summary>
    ''' Scans the loaded items linearly and returns Nothing when the list is empty or no key
    ''' matches.
    ''' </summary>
    Public Shadows Function ItemByPk(key As Guid) As ReportTree
        Return If(Me.Count > 0, Me.Where(Function(itm) Object.Equals(itm.Key, key)).FirstOrDefault, Nothing)
    End Function

    ''' <summary>
    ''' NodeNbr serves as the unique key here; returns the first match or Nothing.
    ''' </summary>
    Public Shadows Function ItemByUk(nodeNbr As Integer) As ReportTree
        Return If(Me.Count > 0, Me.Where(Function(itm) Object.Equals(itm.NodeNbr, nodeNbr)).FirstOrDefault, Nothing)
    End Function

    ''' <summary>
    ''' Fügt ein neues Node-Element in die Liste ein.
    ''' </summary>
    ''' <param name="index">Der nullbasierende Index, an dem <paramref name="item" /> eingefügt werden soll.</param><param name="item">Das Objekt, das eingefügt werden soll.</param>
    Protected Overrides Sub InsertItemCore(ByVal index As Integer, ByVal item As ReportTree)
        ' Keeps each node inserted into a child list linked to its parent by key.
        If item IsNot Nothing AndAlso ParentNode Is Nothing = False Then
            item.ParentNodeKey = ParentNode.Key
        End If

        MyBase.InsertItemCore(index, item)
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ReportTree)
        If item IsNot Nothing AndAlso Me.ParentNode Is Nothing = False Then
            ' Change events are switched off while the inherited values are copied, so the five
            ' assignments raise no notifications; the caller's setting is restored afterwards.
            Dim oldFlag As Boolean = item.RaiseChangeEvents
            item.RaiseChangeEvents = False
            ' Wenn ein Element mit dem Parent verlinkt ist, dann werden die
            ' Werte in das neu einzufügende Element kopiert
            item.NodeFather = Me.ParentNode.NodeNbr
            item.NodeType = 1
            item.NodeLevel = Me.ParentNode.NodeLevel + 1
            item.NodeRoot = Me.ParentNode.NodeRoot
            item.NodeSecurity = Me.ParentNode.NodeSecurity
            item.RaiseChangeEvents = oldFlag
        End If

        ' Every inserted node gets a new number from the manager, even one that arrives with a
        ' number already set.
        item.NodeNbr = MyBase.Manager.GetNextNodeNbr

        MyBase.InsertItem(index, item)

        ' Die Sortiernummer setzt immer am Vater-Objekt voraus!
        ' Wenn das Hinzufügen eines Items von "oben" aus getriggert wird, dann wird
        ' auch die Sortiernummer gesetzt, ansonsten setzt die untergeordnete Methode
        ' "SetCorrectlySort" die Sortiernummer!
        If Me.ParentNode Is Nothing = False Then
            ' Only child lists know their siblings. Example: siblings sorted 1, 2 and 5 give the
            ' new node 6.
            item.NodeSortNbr = Me.GetNextSortNbr()
        End If

        ' Renumbers without saving; the caller decides when to persist.
        Me.SetCorrectlySort(True)
    End Sub

    ''' <summary>
    ''' Returns 0 without a parent, 1 when the parent has no children, otherwise the highest sibling
    ''' sort number plus one.
    ''' </summary>
    Private Function GetNextSortNbr() As Integer
        Return If(Me.ParentNode Is Nothing, 0,
                  If(Me.ParentNode.ReportTrees.Count = 0, 1,
                     Me.ParentNode.ReportTrees.Max(Function(itm) itm.NodeSortNbr) + 1))
    End Function

    Friend Function FindByNodeNbr(nodeNbr As Integer) As ReportTree
        Return MyBase.FindItem("NodeNbr", nodeNbr)
    End Function

    ''' <summary>
    ''' Shifts the items between source and target by one so that the source takes the target's
    ''' place. If source and target share a number, no item qualifies and nothing changes before the
    ''' save.
    ''' </summary>
    Friend Sub Move(ByVal sourceItem As ReportTree, ByVal targetItem As ReportTree)
        If Me.Count = 0 Then Return
        Dim higher As Integer = targetItem.NodeSortNbr

        ' Unsorted source: everything from the target upward moves up one and the source takes the
        ' target's old number; with nothing to shift, it goes after the current maximum.
        If sourceItem.NodeSortNbr = 0 Then
            ' Eine Sortierung wurde noch nicht vorgenommen und
            ' muss erst nachgeholt werden:
            Dim lowList As List(Of ReportTree) = (From itm As ReportTree In Me
                                                  Where itm.NodeSortNbr >= targetItem.NodeSortNbr
                                                  Order By itm.NodeSortNbr).ToList()

            If lowList.Count > 0 Then
                For Each itm As ReportTree In lowList
                    itm.NodeSortNbr += 1
                Next

                sourceItem.NodeSortNbr = higher
            Else
                Dim max As Integer = Me.Max(Function(itm As ReportTree) itm.NodeSortNbr)
                sourceItem.NodeSortNbr = max + 1
            End If
        ElseIf sourceItem.NodeSortNbr > targetItem.NodeSortNbr Then
            ' Unteres bzw. kleineres verschieben
            Dim lowList As List(Of ReportTree) = (From itm As ReportTree In Me
                                                  Where itm.NodeSortNbr > 0 AndAlso
                                                      itm.NodeSortNbr > targetItem.NodeSortNbr And
                                                      itm.NodeSortNbr < sourceItem.NodeSortNbr
                                                  Order By itm.NodeSortNbr).ToList()

            If lowList.Count > 0 Then
                For Each itm As ReportTree In lowList
                    itm.NodeSortNbr += 1
                Next

                sourceItem.NodeSortNbr = higher + 1
            End If
        Else
            ' Oberes bzw.größeres verschieben
            Dim lowList As List(Of ReportTree) = (From itm As ReportTree In Me
                                                  Where itm.NodeSortNbr > 0 AndAlso
                                                      itm.NodeSortNbr > sourceItem.NodeSortNbr And
                                                      itm.NodeSortNbr <= targetItem.NodeSortNbr
                                                  Order By itm.NodeSortNbr).ToList()

            If lowList.Count > 0 Then
                For Each itm As ReportTree In lowList
                    itm.NodeSortNbr -= 1
                Next

                sourceItem.NodeSortNbr = higher
            End If
        End If

        Me.Save(False)
    End Sub

    ''' <summary>
    ''' Korrigiert die Sortierung von allen Elementen in der Liste.
    ''' </summary>
    ''' <param name="doNotSave">Wenn false, dann wird am Ende durch einen Save-Aufruf
    ''' alle Zeilen gespeichert.</param>
    Friend Sub SetCorrectlySort(Optional ByVal doNotSave As Boolean = False)
        If Me.Count = 0 Then Return

        Dim count As Integer = 1
        Dim secNode As ReportTree = Me.FindByNodeNbr(2)

        If secNode Is Nothing = False Then
            secNode.NodeSortNbr = count
            count += 1

            SetCorrectlySort(secNode.ReportTrees, count)
        End If

        Dim genNode As ReportTree = Me.FindByNodeNbr(1)

        If genNode Is Nothing = False Then
            genNode.NodeSortNbr = count
            count += 1

            SetCorrectlySort(genNode.ReportTrees, count)
        End If

        If doNotSave = False Then Me.Save(False)
    End Sub

    ''' <summary>
    ''' Setzt die Sortierreihenfolge korrekt für eine Liste.
    ''' </summary>
    ''' <param name="items">Die Liste.</param>
    ''' <remarks>Die Sortierreihenfolge wird neu und spaltenweise gesetzt.</remarks>
    Private Shared Sub SetCorrectlySort(ByVal items As ReportTrees, ByRef count As Integer)
        If items Is Nothing OrElse items.Count = 0 Then Return

        ' Reloads the child list before it is numbered.
        items.Refresh()

        For Each itm As ReportTree In items
            itm.NodeSortNbr = count
            count += 1

            SetCorrectlySort(itm.ReportTrees, count)
        Next
    End Sub

    ''' <summary>
    ''' Clears each node's cached child data before the base class announces the reload.
    ''' </summary>
    Protected Overrides Sub OnDataReloaded()
        If Me.Count > 0 Then
            For Each itm As ReportTree In Me
                itm.ResetNodes()
            Next
        End If

        MyBase.OnDataReloaded()
    End Sub

    ''' <summary>
    ''' Forwards the change-state switch as a HasChanges property notification so that bound views
    ''' update.
    ''' </summary>
    Private Sub ReportTrees_HasChangesChanged(sender As Object, e As HasChangesEventArgs) Handles Me.HasChangesChanged
        Me.OnPropertyChanged("HasChanges")
    End Sub

End Class
