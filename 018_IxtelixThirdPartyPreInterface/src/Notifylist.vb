Imports System.Collections.Generic

Public Class NotifyList(Of TType)
    Inherits Generic.List(Of TType)

    Public Event ItemAdded(ByVal item As TType)
    Public Event ItemRemoved(ByVal item As TType)

    ''' <summary>
    ''' ItemAdded fires before the item is in the list; an item that a handler has already added
    ''' (NPlanNode's Parent) is not added again. Plain Add raises no event.
    ''' </summary>
    Public Shadows Sub NotifyAdd(Item As TType)
        RaiseEvent ItemAdded(Item)
        If Not Contains(Item) Then MyBase.Add(Item)
    End Sub

    ''' <summary>
    ''' ItemRemoved fires before removal, even if the item is not in the list.
    ''' </summary>
    Public Shadows Sub NotifyRemove(item As TType)
        RaiseEvent ItemRemoved(item)
        MyBase.Remove(item)
    End Sub
End Class
