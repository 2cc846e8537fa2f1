Imports Ixtelix.ThirdParty.PreInterface
Imports Xunit

Public Class NPlanNodeTests
    <Fact>
    Public Sub ChildrenFollowTheirParent()
        Dim root As New NPlanNode With {.Id = "A"}
        Dim b As New NPlanNode With {.Id = "B", .Parent = root}
        Dim c As New NPlanNode With {.Id = "C", .Parent = b}
        Dim d As New NPlanNode With {.Id = "D", .Parent = root}
        Assert.Equal({"B", "C", "D"}, root.AllChildren.Select(Function(n) n.Id))
        Assert.Equal("Node:id:A bez: all:3 direct:2", root.ToString)
        root.DirectChildren.NotifyRemove(b)
        Assert.Null(b.Parent)
        Assert.Equal({"D"}, root.AllChildren.Select(Function(n) n.Id))
        ' A child added through the list gets its parent and stands in the list once.
        root.DirectChildren.NotifyAdd(b)
        Assert.Same(root, b.Parent)
        Assert.Equal({"D", "B", "C"}, root.AllChildren.Select(Function(n) n.Id))
        root.DirectChildren.NotifyRemove(b)
        Assert.Equal({"D"}, root.AllChildren.Select(Function(n) n.Id))
        ' A node given a new parent leaves the old one and stands once under the new.
        d.Parent = b
        d.Parent = b
        Assert.Empty(root.DirectChildren)
        Assert.Equal({"C", "D"}, b.DirectChildren.Select(Function(n) n.Id))
    End Sub
End Class
