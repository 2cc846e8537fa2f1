''' <summary>
''' Groups flat ForeignKey rows, one per column pair, into ShemaRelation objects that each hold a
''' RelColumns list. ShemaRelations.Add finds or creates the relation matching name, parent table
''' and child table, then hands the row to RelColumns.Add, which adds the column pair only if that
''' pair is not there yet. Both Add overloads are Friend, so code outside the assembly can only read
''' and search. Equality and ordering use different keys: relations are equal by their table pair
''' but sort by name then tables, and column pairs sort by Sequence first.
''' </summary>
Public Class ShemaRelations
    Inherits List(Of ShemaRelation)

    ''' <summary>
    ''' Relation-level values (name, tables, IsDisabled, IsNotTrusted) come from the first row seen
    ''' for a relation; later rows only add columns. Two rows for FK_X with Sequence 1 and 2 give
    ''' one relation with two columns.
    ''' </summary>
    Friend Overloads Sub Add(ByVal fk As ForeignKey)
        If fk Is Nothing Then
            Throw New ArgumentNullException("fk")
        End If

        Dim rel As ShemaRelation
        ' Find throws ArgumentNullException when the name or either table name is null, empty or
        ' whitespace, so rows missing any of these cannot be added.
        rel = Find(fk.Name, fk.PKTableName, fk.FKTableName)

        If rel Is Nothing Then
            rel = New ShemaRelation(fk.DBAppType)
            rel.Name = fk.Name
            rel.PKTableName = fk.PKTableName
            rel.FKTableName = fk.FKTableName
            rel.IsDisabled = fk.IsDisabled
            rel.IsNotTrusted = fk.IsNotTrusted
            MyBase.Add(rel)
        End If

        ' This resolves to the RelColumns.Add(ForeignKey) overload, which skips a column pair
        ' already present.
        rel.Columns.Add(fk)
    End Sub

    Public Function Find(ByVal name As String, ByVal pkTblName As String, ByVal fkTblName As String) As ShemaRelation
        If String.IsNullOrWhiteSpace(name) Then
            Throw New ArgumentNullException("name")
        End If
        If String.IsNullOrWhiteSpace(pkTblName) Then
            Throw New ArgumentNullException("pkTblName")
        End If
        If String.IsNullOrWhiteSpace(fkTblName) Then
            Throw New ArgumentNullException("fkTblName")
        End If

        ' All three values are matched ignoring case under the invariant culture, and the first
        ' match wins if several exist.
        Return (From itm In Me Where String.Equals(itm.Name, name, StringComparison.InvariantCultureIgnoreCase) _
                AndAlso String.Equals(itm.PKTableName, pkTblName, StringComparison.InvariantCultureIgnoreCase) _
                AndAlso String.Equals(itm.FKTableName, fkTblName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()
    End Function

    Public Function Exists(ByVal name As String, ByVal pkTblName As String, ByVal fkTblName As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then
            Throw New ArgumentNullException("name")
        End If
        If String.IsNullOrWhiteSpace(pkTblName) Then
            Throw New ArgumentNullException("pkTblName")
        End If
        If String.IsNullOrWhiteSpace(fkTblName) Then
            Throw New ArgumentNullException("fkTblName")
        End If

        ' Same match rule and argument checks as Find, but it only reports whether at least one
        ' relation matches.
        Return (From itm In Me Where String.Equals(itm.Name, name, StringComparison.InvariantCultureIgnoreCase) _
                AndAlso String.Equals(itm.PKTableName, pkTblName, StringComparison.InvariantCultureIgnoreCase) _
                AndAlso String.Equals(itm.FKTableName, fkTblName, StringComparison.InvariantCultureIgnoreCase)).Count > 0
    End Function


End Class

Public Class ShemaRelation
    Inherits BaseDBObject
    Implements IComparable(Of ShemaRelation)

    Private _Name As String
    Private _PKTableName As String
    Private _FKTableName As String
    Private _IsDisabled As Boolean
    Private _IsNotTrusted As Boolean
    ''' <summary>
    ''' The list is made with the relation and the property is read-only, so it cannot be replaced,
    ''' though its contents can still change.
    ''' </summary>
    Private _Columns As New RelColumns()

    Public Sub New(ByVal dbAppType As DBAppType)
        MyBase.New(dbAppType)
    End Sub

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property PKTableName() As String
        Get
            Return _PKTableName
        End Get
        Set(ByVal Value As String)
            _PKTableName = Value
        End Set
    End Property

    Public Property FKTableName() As String
        Get
            Return _FKTableName
        End Get
        Set(ByVal Value As String)
            _FKTableName = Value
        End Set
    End Property

    Public Property IsDisabled() As Boolean
        Get
            Return _IsDisabled
        End Get
        Set(ByVal Value As Boolean)
            _IsDisabled = Value
        End Set
    End Property

    Public Property IsNotTrusted() As Boolean
        Get
            Return _IsNotTrusted
        End Get
        Set(ByVal Value As Boolean)
            _IsNotTrusted = Value
        End Set
    End Property

    ReadOnly Property Columns() As RelColumns
        Get
            Return _Columns
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Name is not compared, so two differently named constraints between the same tables are equal
    ''' here while Find keeps them apart; tables are compared ignoring case under the current
    ''' culture.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then
            Return False
        End If

        Dim other As ShemaRelation
        other = DirectCast(obj, ShemaRelation)

        If Not String.Equals(PKTableName, other.PKTableName, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If
        If Not String.Equals(FKTableName, other.FKTableName, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If

        Return True
    End Function

    Public Function CompareTo(other As ShemaRelation) As Integer Implements IComparable(Of ShemaRelation).CompareTo
        Return ShemaRelation.Compare(Me, other)
    End Function

    ''' <summary>
    ''' Nothing sorts before any instance and two Nothings are equal; after that Name, then
    ''' PKTableName, then FKTableName decide, each by String.Compare, which is case-sensitive and
    ''' culture-aware, so two relations equal under Equals can still return nonzero.
    ''' </summary>
    Public Shared Function Compare(ByVal a As ShemaRelation, ByVal b As ShemaRelation) As Integer
        Dim ct As Integer

        If a Is Nothing Then
            If b Is Nothing Then
                Return 0
            Else
                Return -1
            End If
        Else
            If b Is Nothing Then
                Return 1
            End If
        End If

        ct = String.Compare(a.Name, b.Name)
        If ct <> 0 Then
            Return ct
        End If

        ct = String.Compare(a.PKTableName, b.PKTableName)
        If ct <> 0 Then
            Return ct
        End If

        ct = String.Compare(a.FKTableName, b.FKTableName)

        Return ct
    End Function


End Class


Public Class RelColumns
    Inherits List(Of RelColumn)

    ''' <summary>
    ''' Pairs are keyed on the two column names; for a duplicate pair the existing entry and its
    ''' Sequence stay as they are and the new row's Sequence is dropped. Find throws when either
    ''' column name is null or whitespace.
    ''' </summary>
    Friend Overloads Sub Add(ByVal fk As ForeignKey)
        If fk Is Nothing Then
            Throw New ArgumentNullException("fk")
        End If

        Dim col As RelColumn
        col = Find(fk.PKColumnName, fk.FKColumnName)

        If col Is Nothing Then
            col = New RelColumn(fk.DBAppType)
            col.PKColumnName = fk.PKColumnName
            col.FKColumnName = fk.FKColumnName
            col.Sequence = fk.Sequence
            MyBase.Add(col)
        End If
    End Sub

    Public Function Find(ByVal pkColName As String, ByVal fkColName As String) As RelColumn
        If String.IsNullOrWhiteSpace(pkColName) Then
            Throw New ArgumentNullException("pkColName")
        End If
        If String.IsNullOrWhiteSpace(fkColName) Then
            Throw New ArgumentNullException("fkColName")
        End If

        ' Both names are matched ignoring case under the invariant culture; the first match is
        ' returned, or Nothing.
        Return (From itm In Me Where String.Equals(itm.PKColumnName, pkColName, StringComparison.InvariantCultureIgnoreCase) _
                AndAlso String.Equals(itm.FKColumnName, fkColName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()
    End Function

End Class

Public Class RelColumn
    Inherits BaseDBObject
    Implements IComparable(Of RelColumn)

    Private _PKColumnName As String
    Private _FKColumnName As String
    Private _Sequence As Integer

    Public Sub New(ByVal dbAppType As DBAppType)
        MyBase.New(dbAppType)
    End Sub

    Public Property PKColumnName() As String
        Get
            Return _PKColumnName
        End Get
        Set(ByVal Value As String)
            _PKColumnName = Value
        End Set
    End Property

    Public Property FKColumnName() As String
        Get
            Return _FKColumnName
        End Get
        Set(ByVal Value As String)
            _FKColumnName = Value
        End Set
    End Property

    Public Property Sequence() As Integer
        Get
            Return _Sequence
        End Get
        Set(ByVal Value As Integer)
            _Sequence = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Me.PKColumnName + " / " + FKColumnName
    End Function

    ''' <summary>
    ''' Both column names are compared ignoring case under the current culture, and Sequence is
    ''' ignored.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then
            Return False
        End If

        Dim other As RelColumn
        other = DirectCast(obj, RelColumn)

        If Not String.Equals(Me.PKColumnName, other.PKColumnName, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If

        If Not String.Equals(FKColumnName, other.FKColumnName, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If

        Return True
    End Function

    Public Function CompareTo(other As RelColumn) As Integer Implements IComparable(Of RelColumn).CompareTo
        Return RelColumn.Compare(Me, other)
    End Function

    ''' <summary>
    ''' Nothing sorts first; then Sequence ascending decides, so Sequence 1 comes before 2 whatever
    ''' the names are. Only on equal Sequence do the PK and then FK column names decide, using
    ''' String.Compare.
    ''' </summary>
    Public Shared Function Compare(ByVal a As RelColumn, ByVal b As RelColumn) As Integer
        Dim ct As Integer

        If a Is Nothing Then
            If b Is Nothing Then
                Return 0
            Else
                Return -1
            End If
        Else
            If b Is Nothing Then
                Return 1
            End If
        End If

        If a.Sequence < b.Sequence Then
            ct = -1
        ElseIf a.Sequence > b.Sequence Then
            ct = 1
        Else
            ct = 0
        End If
        If ct <> 0 Then
            Return ct
        End If

        ct = String.Compare(a.PKColumnName, b.PKColumnName)
        If ct <> 0 Then
            Return ct
        End If

        ct = String.Compare(a.FKColumnName, b.FKColumnName)

        Return ct
    End Function


End Class
