' Holds the stored window positions as an observable collection that is serialized as part of
' WindowsSettings. Lookups by window namespace and class name are compared case-insensitively.
Imports Ixtelix.Core.TypeExtensions
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System
Imports System.Windows

<Serializable()>
<Xml.Serialization.XmlType()>
Public Class WindowPositions : Inherits ObservableCollection(Of WindowPosition)

    Public Sub New()
        ' /*nothing by now*/
    End Sub

    Public Function Find([nameSpace] As String, windowName As String) As WindowPosition
        ' Returns the first match, or Nothing for an empty collection or no match. A Nothing
        ' argument matches only entries whose field is also Nothing.
        Return If(Me.Count <= 0, Nothing, Me.Where(Function(itm) String.Equals(itm.NameSpace, [nameSpace], StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(itm.WindowName, windowName, StringComparison.OrdinalIgnoreCase)).FirstOrDefault)
    End Function

    Public Function Exists([nameSpace] As String, windowName As String) As Boolean
        If Me.Count <= 0 Then Return False
        If Find([nameSpace], windowName) Is Nothing Then Return False
        Return True
    End Function

    Public Function Exists(item As WindowPosition) As Boolean
        ' A Nothing item counts as not present.
        If item Is Nothing Then Return False
        Return Exists(item.NameSpace, item.WindowName)
    End Function

    'Set default sort description
    Friend Sub SetDefaultSort()
        ' Sort, from the imported extensions, is given the key of namespace followed by window
        ' name; it runs from Save through WindowsSettings.SetDefaultSort.
        Me.Sort(Function(itm) itm.NameSpace + itm.WindowName)
    End Sub

End Class
