' Keeps a collection of DgUser items that can be looked up by name, tells the single global entry
' apart from named ones, and passes the collection's manager to each item as it is inserted.
Imports Ixtelix.Core

Public Class DgUsers
    Inherits EditableObjectsExtended(Of DgUser)

    Private _manager As DgManager

    <Xml.Serialization.XmlIgnore>
    Public Property Manager() As DgManager
        Get
            Return Me._manager
        End Get
        Friend Set(ByVal value As DgManager)
            Me._manager = value
        End Set
    End Property

    Public Function FindGlobal() As DgUser
        If (Me.Count <= 0) Then
            Return Nothing
        Else
            Return Me.Where(Function(itm) itm.IsGlobal).FirstOrDefault
        End If
    End Function

    Public Function Find(name As String) As DgUser
        If (Me.Count <= 0) Then
            Return Nothing
        Else
            ' The name match ignores case and skips global entries, so a global user never answers
            ' a name lookup; the first match wins.
            Return Me.Where(Function(itm) String.Equals(itm.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso Not itm.IsGlobal).FirstOrDefault
        End If
    End Function

    Public Function Exists(name As String) As Boolean
        If Me.Count <= 0 Then
            Return False
        ElseIf Me.Find(name) Is Nothing Then
            Return False
        End If

        Return True
    End Function

    Public Function Exists(item As DgUser) As Boolean
        If item Is Nothing Then
            Return False
        Else
            ' Matches by name only, so a different object with the same name counts as existing.
            Return Me.Exists(item.Name)
        End If
    End Function

    Protected Overrides Sub InsertItem(index As Integer, item As DgUser)
        If item IsNot Nothing AndAlso Me.Manager IsNot Nothing Then
            ' A collection without a manager leaves the item's own manager unchanged.
            item.Manager = Me.Manager
        End If
        MyBase.InsertItem(index, item)
    End Sub

    Friend Sub SetDefaultSort()
        If Me.Count = 0 Then
            ' An empty collection keeps its current Sort setting.
            Return
        End If

        For Each usr In Me
            usr.SetDefaultSort()
        Next

        ' Each user's own default sort is set first; then the collection sorts by IsGlobal, then
        ' Name.
        Me.Sort = "IsGlobal, Name"
        Me.ApplySort()
    End Sub

End Class
