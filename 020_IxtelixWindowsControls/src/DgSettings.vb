' Holds one user's grid settings, found by namespace, window type name and grid name, and passes
' its manager to each setting inserted.
Imports System.Linq
Imports Ixtelix.Core

Public Class DgSettings
    Inherits EditableObjectsExtended(Of DgSetting)

    Private _manager As DgManager

    <Xml.Serialization.XmlIgnore()>
    Public Property Manager As DgManager
        Get
            Return _manager
        End Get
        Friend Set(ByVal value As DgManager)
            _manager = value
        End Set
    End Property


    ''' <summary>
    ''' Matches all three parts with ordinal, case-insensitive comparison and returns the first
    ''' match, or Nothing when the list is empty or nothing matches.
    ''' </summary>
    Public Function Find(ByVal [nameSpace] As String, ByVal windowName As String, ByVal name As String) As DgSetting
        Return If(Count <= 0 , Nothing , Where(Function(itm) String.Equals(itm.NameSpace, [nameSpace], StringComparison.OrdinalIgnoreCase) AndAlso
                                                           String.Equals(itm.WindowName, windowName, StringComparison.OrdinalIgnoreCase) AndAlso
                                                           String.Equals(itm.Name, name, StringComparison.OrdinalIgnoreCase)).FirstOrDefault)
    End Function

    Public Function Exists(ByVal [nameSpace] As String, ByVal windowName As String, ByVal name As String) As Boolean
        Return If(Count <= 0, False, If(Find([nameSpace], windowName, name) Is Nothing, False, True))
    End Function

    Public Function Exists(ByVal item As DgSetting) As Boolean
        Return If(item Is Nothing, False, Exists(item.NameSpace, item.WindowName, item.Name))
    End Function

    ''' <summary>
    ''' An item inserted while Manager is still Nothing keeps its own manager; after Load,
    ''' UpdateManager sets it on every item.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As DgSetting)
        If item IsNot Nothing AndAlso Me.Manager IsNot Nothing Then
            item.Manager = Me.Manager
        End If
        MyBase.InsertItem(index, item)
    End Sub


    ''' <summary>
    ''' Sorts the columns inside each setting first, then this list by namespace, window name and
    ''' grid name; an empty list is left alone.
    ''' </summary>
    Friend Sub SetDefaultSort()
        If Me.Count = 0 Then Exit Sub
        For Each dgSetting As DgSetting In Me
            dgSetting.SetDefaultSort()
        Next
        Me.Sort = "[NameSpace], WindowName, Name"
        Me.ApplySort()
    End Sub


End Class
