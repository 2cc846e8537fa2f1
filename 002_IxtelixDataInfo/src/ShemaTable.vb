' Describes one database table by catalog, schema and name, plus hierarchy numbers and a
' dependency rank, on top of a BaseDBObject built for a given DBAppType. Equals treats two tables
' as the same when the three name parts match ignoring case. Compare and CompareTo order tables
' first by SortedByDependency, so sorting a list yields dependency order, then by catalog, schema
' and name.
Imports System.Text

Public Class ShemaTable
    Inherits BaseDBObject
    Implements IComparable(Of ShemaTable)

    Public Sub New(ByVal dbAppType As DBAppType)
        MyBase.New(dbAppType)
    End Sub

    Private _Catalog As String
    Public Property Catalog() As String
        Get
            Return _Catalog
        End Get
        Set(value As String)
            _Catalog = value
        End Set
    End Property

    Private _Schema As String
    Public Property Schema() As String
        Get
            Return _Schema
        End Get
        Set(value As String)
            _Schema = value
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Private _HierarchyGrpNr As Integer
    Public Property HierarchyGrpNr() As Integer
        Get
            Return _HierarchyGrpNr
        End Get
        Set(value As Integer)
            _HierarchyGrpNr = value
        End Set
    End Property

    Private _HierarchyLevel As Integer
    Public Property HierarchyLevel() As Integer
        Get
            Return _HierarchyLevel
        End Get
        Set(value As Integer)
            _HierarchyLevel = value
        End Set
    End Property

    ''' <summary>
    ''' Rank used as the first sort key in Compare; lower values sort first.
    ''' </summary>
    Private _SortedByDependency As Integer
    Public Property SortedByDependency() As Integer
        Get
            Return _SortedByDependency
        End Get
        Set(value As Integer)
            _SortedByDependency = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a short debug text, e.g. Name Orders, level 2, rank 5 gives "Orders L: 2 S: 5".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder
        sb.Append(Name)
        sb.Append(" L: ")
        sb.Append(HierarchyLevel)
        sb.Append(" S: ")
        sb.Append(SortedByDependency)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Only an object of exactly this runtime type can be equal, so a subclass instance gives
    ''' False. Hierarchy fields and rank are ignored, and the name parts match under the current
    ''' culture ignoring case.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then
            Return False
        End If
        Dim other As ShemaTable = CType(obj, ShemaTable)

        If Not String.Equals(Catalog, other.Catalog, StringComparison.CurrentCultureIgnoreCase) Then Return False
        If Not String.Equals(Schema, other.Schema, StringComparison.CurrentCultureIgnoreCase) Then Return False
        If Not String.Equals(Name, other.Name, StringComparison.CurrentCultureIgnoreCase) Then Return False

        Return True
    End Function

    Public Overloads Function CompareTo(ByVal other As ShemaTable) As Integer Implements System.IComparable(Of ShemaTable).CompareTo
        Return ShemaTable.Compare(Me, other)
    End Function

    ''' <summary>
    ''' Nothing sorts before any table and two Nothings are equal. Otherwise the rank decides, e.g.
    ''' rank 1 against rank 3 gives a negative result whatever the names. Only on equal rank do
    ''' catalog, schema and name compare in turn, culture-sensitive and case-sensitive, and a's
    ''' Catalog, Schema and Name must be set once reached.
    ''' </summary>
    Public Shared Overloads Function Compare(ByVal a As ShemaTable, ByVal b As ShemaTable) As Integer
        Const LESSTHAN As Integer = -1
        Const EQUAL As Integer = 0
        Const GREATERTHAN As Integer = 1

        If a Is Nothing Then
            If b Is Nothing Then
                Return EQUAL
            Else
                Return LESSTHAN
            End If
        ElseIf b Is Nothing Then
            Return GREATERTHAN
        End If

        Dim Result As Integer = a.SortedByDependency.CompareTo(b.SortedByDependency)
        If Result <> EQUAL Then Return Result

        Result = a.Catalog.CompareTo(b.Catalog)
        If Result <> EQUAL Then Return Result

        Result = a.Schema.CompareTo(b.Schema)
        If Result <> EQUAL Then Return Result

        Result = a.Name.CompareTo(b.Name)

        Return Result
    End Function
End Class
