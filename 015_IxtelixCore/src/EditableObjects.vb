Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' Basisklasse für Auflistungen bearbeitbarer Objekte. Sort nimmt auch mehrere Eigenschaften
''' auf (z.B. "[NameSpace], WindowName DESC"), ApplySort sortiert danach.
''' </summary>
<Serializable()>
Public MustInherit Class EditableObjects(Of T As EditableObject)
    Inherits CustomBindingList(Of T)

    ''' <summary>
    ''' Holds the sort text exactly as given, including brackets and ASC/DESC. When empty, Sort
    ''' reports the base class value instead.
    ''' </summary>
    Private _sortString As String = ""

    Protected Sub New()
    End Sub

    Protected Sub New(ByVal collection As IEnumerable(Of T))
        ' Items are added through AddRange, the same path as later additions.
        AddRange(collection)
    End Sub

    ''' <summary>
    ''' Anzahl der Einträge in der Reihenfolge, in der sie hinzugefügt wurden.
    ''' </summary>
    <XmlIgnore()>
    <Browsable(False)>
    Protected ReadOnly Property OriginalListCount As Integer
        Get
            Return OriginalList.Count
        End Get
    End Property

    <XmlIgnore()>
    <Browsable(False)>
    Public Overrides Property Sort As String
        Get
            ' After a single-property sort, both the stored text and the base Sort are set. The
            ' getter still returns the full original text.
            If String.IsNullOrWhiteSpace(_sortString) Then Return MyBase.Sort
            Return _sortString
        End Get
        Set(ByVal value As String)
            ' Nothing becomes "" so that Split in ApplySort does not fail. Setting Sort re-sorts
            ' at once.
            _sortString = If(value, "")
            ApplySort()
        End Set
    End Property

    ''' <summary>
    ''' Sortiert die Liste nach den Eigenschaften in Sort (durch Komma getrennt, optional ASC/DESC).
    ''' </summary>
    Public Sub ApplySort()
        ' Empty entries are dropped, so "A,,B" gives two parts.
        Dim parts = _sortString.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length <= 1 Then
            ' With at most one part, sorting is left to the base class with brackets removed. For
            ' example, "[Name] DESC" sets base Sort to "Name" and Direction to Descending, and ""
            ' sets base Sort to Nothing. A single word such as "Name" leaves Direction as it was.
            Dim words = If(parts.Length = 0, New String() {}, parts(0).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
            MyBase.Sort = If(words.Length = 0, Nothing, words(0).Replace("[", "").Replace("]", ""))
            If words.Length > 1 Then Direction = If(words(words.Length - 1).Equals("DESC", StringComparison.OrdinalIgnoreCase), ListSortDirection.Descending, ListSortDirection.Ascending)
            Return
        End If

        Dim prps = TypeDescriptor.GetProperties(GetType(T))
        Dim sorts As New List(Of ListSortDescription)
        For Each part In parts
            Dim words = part.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Properties of T are found by name ignoring case.
            Dim prp = prps.Find(words(0).Replace("[", "").Replace("]", ""), True)
            ' An unknown name throws before the list is touched, so the existing order stays
            ' intact.
            If prp Is Nothing Then Throw New ArgumentException("Die Eigenschaft """ & words(0) & """ konnte in """ & GetType(T).Name & """ nicht gefunden werden.", "Sort")
            ' Only a trailing DESC sorts descending. Any other trailing word, such as ASC, sorts
            ' ascending.
            Dim desc = words.Length > 1 AndAlso words(words.Length - 1).Equals("DESC", StringComparison.OrdinalIgnoreCase)
            sorts.Add(New ListSortDescription(prp, If(desc, ListSortDirection.Descending, ListSortDirection.Ascending)))
        Next

        ' Properties are compared in the order listed, and the first non-zero result decides.
        ' Descending negates it. With "[NameSpace], WindowName DESC", items with equal NameSpace
        ' are ordered by WindowName, highest first. Comparer.Default throws if the values are not
        ' comparable.
        ListRef.Sort(Function(x As T, y As T) As Integer
                         For Each itemSort In sorts
                             Dim result = Comparer.Default.Compare(itemSort.PropertyDescriptor.GetValue(x), itemSort.PropertyDescriptor.GetValue(y))
                             If result <> 0 Then Return If(itemSort.SortDirection = ListSortDirection.Ascending, result, -result)
                         Next
                         Return 0
                     End Function)

        ' One Reset tells bound controls to reload the whole list. It is skipped while
        ' RaiseListChangedEvents is off.
        If RaiseListChangedEvents Then
            OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
            OnCollectionReset()
        End If
    End Sub

End Class
