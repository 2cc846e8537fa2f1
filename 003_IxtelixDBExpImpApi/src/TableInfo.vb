' Describes one table to process: its name, an optional WHERE filter, per-column info used to look
' up replacement values, and whether it came from a text file. The name and filter are
' XML-serialized as an attribute and a WhereExpression element, but the column list and the
' text-file flag are not. Two instances are equal when name and filter match, ignoring case under
' the current culture. Columns and the flag play no part in that test.
Imports System.Text
Imports System.Xml.Serialization

<XmlType()>
Public Class TableInfo

    <XmlAttribute()>
    Public Property TableName As String
    <XmlElement("WhereExpression")>
    Public Property Where As String
    <XmlIgnore()>
    Public ReadOnly Property ColumnInfos As ColumnInfoCollection = New ColumnInfoCollection

    'Marks if the information in the TableInfo was copied from the text-file (not directed from the database).
    'TRUE -> table was loaded from text-file
    'FALSE -> table info is from database.
    <XmlIgnore()>
    Friend ReadOnly Property FromTextfile As Boolean

    Public Sub New()

    End Sub

    Public Sub New(tableName As String, Optional where As String = Nothing)
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        Me.TableName = tableName
        Me.Where = [where]
        Me._FromTextfile = False
    End Sub

    ''' <summary>
    ''' Special constructor for text-based TableInfo.
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <param name="fromTextfile"></param>
    ''' <param name="where"></param>
    Friend Sub New(tableName As String, fromTextfile As Boolean, Optional where As String = Nothing)
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        Me.TableName = tableName
        Me.Where = [where]
        Me._FromTextfile = fromTextfile
    End Sub

    Public Function GetReplaceValue(colName As String) As String
        ' Returns Nothing both when no columns are known and when colName has no match, so callers
        ' cannot tell those cases apart from a column whose replacement value is itself Nothing.
        If Me.ColumnInfos.Count = 0 Then Return Nothing

        Dim foundColumnInf As ColumnInfo = Me.ColumnInfos.Find(colName)
        If foundColumnInf Is Nothing Then Return Nothing

        Return foundColumnInf.ReplaceValueWith
    End Function

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder
        sb.Append(Me.TableName)
        If Not String.IsNullOrWhiteSpace(Me.Where) Then
            ' Example: name Orders with filter Id > 5 gives "Orders (WHERE Id > 5)"; a blank
            ' filter gives just "Orders".
            sb.Append(" (WHERE ")
            sb.Append(Me.Where)
            sb.Append(")")
        End If
        Return sb.ToString
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Requires the exact same runtime type, so an instance of a derived type never equals a
        ' plain TableInfo.
        If obj Is Nothing OrElse Not Me.GetType.Equals(obj.GetType) Then Return False
        Dim ti As TableInfo = DirectCast(obj, TableInfo)
        Return Equals(Me, ti)
    End Function

    Public Overloads Shared Function Equals(objA As TableInfo, objB As TableInfo) As Boolean
        If objA Is Nothing Then
            If objB Is Nothing Then Return True
            Return False
        End If
        If objB Is Nothing Then Return False
        If Not String.Equals(objA.TableName, objB.TableName, StringComparison.CurrentCultureIgnoreCase) Then Return False
        ' Nothing only equals Nothing here, so a filter of Nothing and an empty filter count as
        ' different.
        If Not String.Equals(objA.Where, objB.Where, StringComparison.CurrentCultureIgnoreCase) Then Return False
        Return True
    End Function

End Class
