' Describes one database view by catalog, schema and name on top of BaseDBObject, like ShemaTable
' but without hierarchy or dependency data. Equals matches views whose three name parts agree
' ignoring case, and Compare and CompareTo order them by catalog, then schema, then name.
Imports System.Text

Public Class ShemaView
    Inherits BaseDBObject
    Implements IComparable(Of ShemaView)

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

    ''' <summary>
    ''' Gives only the view name; catalog and schema are left out.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder
        sb.Append(Name)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Requires the exact same runtime type, then compares catalog, schema and name under the
    ''' current culture ignoring case, so dbo.Sales and DBO.SALES are equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then
            Return False
        End If
        Dim other As ShemaView = CType(obj, ShemaView)

        If Not String.Equals(Catalog, other.Catalog, StringComparison.CurrentCultureIgnoreCase) Then Return False
        If Not String.Equals(Schema, other.Schema, StringComparison.CurrentCultureIgnoreCase) Then Return False
        If Not String.Equals(Name, other.Name, StringComparison.CurrentCultureIgnoreCase) Then Return False

        Return True
    End Function

    Public Overloads Function CompareTo(ByVal other As ShemaView) As Integer Implements System.IComparable(Of ShemaView).CompareTo
        Return ShemaView.Compare(Me, other)
    End Function

    ''' <summary>
    ''' Nothing sorts before any view and two Nothings are equal. Otherwise the first differing part
    ''' of catalog, schema and name decides under a culture-sensitive, case-sensitive comparison, so
    ''' a's three parts must be set once reached.
    ''' </summary>
    Public Shared Overloads Function Compare(ByVal a As ShemaView, ByVal b As ShemaView) As Integer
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

        Dim Result As Integer = a.Catalog.CompareTo(b.Catalog)
        If Result <> EQUAL Then Return Result

        Result = a.Schema.CompareTo(b.Schema)
        If Result <> EQUAL Then Return Result

        Result = a.Name.CompareTo(b.Name)
        If Result <> EQUAL Then Return Result

        Return EQUAL
    End Function
End Class
