Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Ixtelix.Core
Imports Ixtelix.Data
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info

''' <summary>
''' One table with rows that depend on a record which is to be deleted.
''' </summary>
Public Class DependencyInfo

    Friend Sub New(level As Integer, tableName As String, whereExpression As String, keyCopies As Integer, rowCount As Integer, action As DependencyUpdateAction)
        Me.Level = level
        Me.KeyCopies = keyCopies
        Me.TableName = tableName
        Me.WhereExpression = whereExpression
        Me.RowCount = rowCount
        Me.Action = action
    End Sub

    ''' <summary>
    ''' 1 for tables that reference the record directly, 2 for tables that reference those, ...
    ''' </summary>
    Public ReadOnly Property Level As Integer
    Public ReadOnly Property TableName As String
    ''' <summary>
    ''' The database holds no captions, so this is the table name.
    ''' </summary>
    Public ReadOnly Property Caption As String
        Get
            Return TableName
        End Get
    End Property
    Public ReadOnly Property RowCount As Integer
    Public ReadOnly Property Action As DependencyUpdateAction
    ''' <summary>
    ''' Selects the dependent rows; its parameters are DependencyInfos.KeyValues.
    ''' </summary>
    Friend ReadOnly Property WhereExpression As String
    ''' <summary>
    ''' How often the record's key condition stands in WhereExpression (positional parameters).
    ''' </summary>
    Friend ReadOnly Property KeyCopies As Integer

End Class

''' <summary>
''' All tables with rows that depend on one record, found through the foreign keys of the database.
''' </summary>
Public Class DependencyInfos
    Inherits ReadOnlyCollection(Of DependencyInfo)

    Friend Sub New(list As IList(Of DependencyInfo), keyValues As Object())
        MyBase.New(list)
        Me.KeyValues = keyValues
    End Sub

    ''' <summary>
    ''' The primary key values of the record, in the order of the parameters in the where expressions.
    ''' </summary>
    Friend ReadOnly Property KeyValues As Object()

    Public ReadOnly Property CanDelete As Boolean
        Get
            Return Not Me.Any(Function(itm) itm.Action = DependencyUpdateAction.CanNotDelete)
        End Get
    End Property

    Public Function GetDependencyInfosPerAction(action As DependencyUpdateAction) As ReadOnlyCollection(Of DependencyInfo)
        Return New ReadOnlyCollection(Of DependencyInfo)(Me.Where(Function(itm) itm.Action = action).ToList())
    End Function

End Class

''' <summary>
''' Prüft und löscht die abhängigen Daten eines Datensatzes (über die Fremdschlüssel der Datenbank).
''' Every relation deletes its dependent rows with the record (DependencyUpdateAction.Delete), as
''' DelDataWithDependencies does.
''' </summary>
Public Module CanDeleteDependencyDataHelper

    Public Function CanDeleteDependencyData(data As IDataRowObject) As DependencyInfos
        If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
        Dim ds As BaseDataSet = data.DataSet
        Dim tableName As String = data.SourceColumnInfo.TableName
        Dim pkValues As Dictionary(Of String, Object) = data.GetPkValuesWithFldName()
        Dim prm As String = If(ds.ProviderName = Ixtelix.Data.Core.ProviderName.Sql, "@p{0}", "?")
        Dim where As String = String.Join(" AND ", pkValues.Keys.Select(Function(fld, i) String.Format("[{0}] = {1}", fld, String.Format(prm, i))))

        Dim result As New List(Of DependencyInfo)
        Dim keyValues As Object() = pkValues.Values.ToArray()
        If pkValues.Count > 0 Then
            Using dbInfo As New DatabaseInfo(ds.ProviderName, ds.ConnectionString)
                AddDependencies(dbInfo, ds, tableName, where, keyValues, 1, 1, New List(Of String) From {tableName}, result)
            End Using
        End If
        Return New DependencyInfos(result, keyValues)
    End Function

    ''' <summary>
    ''' Adds the tables that reference rows of tableName selected by where, and below them their own
    ''' dependants. A table already on the path (self or circular reference) is not followed again.
    ''' </summary>
    Private Sub AddDependencies(dbInfo As DatabaseInfo, ds As BaseDataSet, tableName As String, where As String, keyValues As Object(), keyCopies As Integer, level As Integer, path As List(Of String), result As List(Of DependencyInfo))
        Dim childFks = dbInfo.GetForeignKeys(tableName).Where(Function(fk) String.Equals(fk.PKTableName, tableName, StringComparison.CurrentCultureIgnoreCase)).ToList()
        For Each fkGroup In childFks.GroupBy(Function(fk) fk.FKTableName & "|" & fk.Name)
            Dim childTable As String = fkGroup.First().FKTableName
            If path.Contains(childTable, StringComparer.CurrentCultureIgnoreCase) Then Continue For
            Dim childWhere As String = String.Join(" AND ", fkGroup.Select(Function(fk) String.Format("[{0}] IN (SELECT [{1}] FROM [{2}] WHERE {3})", fk.FKColumnName, fk.PKColumnName, tableName, where)))
            Dim childCopies As Integer = keyCopies * fkGroup.Count()
            Dim cnt As Object = ExecuteScalar(ds.ProviderName, String.Format("SELECT COUNT(*) FROM [{0}] WHERE {1}", childTable, childWhere), ds.Connection, ds.Transaction, 60, CreateParameters(ds, keyValues, childCopies))
            Dim rowCount As Integer = If(cnt Is Nothing OrElse IsDBNull(cnt), 0, CInt(cnt))
            If rowCount = 0 Then Continue For
            result.Add(New DependencyInfo(level, childTable, childWhere, childCopies, rowCount, DependencyUpdateAction.Delete))
            AddDependencies(dbInfo, ds, childTable, childWhere, keyValues, childCopies, level + 1, New List(Of String)(path) From {childTable}, result)
        Next
    End Sub

    ''' <summary>
    ''' Deletes the dependent rows (deepest level first) and then the record, in one transaction of
    ''' the record's DataSet (or in the caller's, if one is open).
    ''' </summary>
    Public Function DeleteDependencyData(data As IDataRowObject, depInfos As DependencyInfos) As Boolean
        If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
        If depInfos Is Nothing OrElse Not depInfos.CanDelete Then Return False
        Dim ds As BaseDataSet = data.DataSet
        Dim ownTransaction As Boolean = (ds.Transaction Is Nothing)
        If ownTransaction Then ds.BeginTransaction()
        Try
            For Each depInfo In depInfos.Where(Function(itm) itm.Action = DependencyUpdateAction.Delete).OrderByDescending(Function(itm) itm.Level)
                ExecuteNonQuery(ds.ProviderName, String.Format("DELETE FROM [{0}] WHERE {1}", depInfo.TableName, depInfo.WhereExpression), ds.Connection, ds.Transaction, 60, CreateParameters(ds, depInfos.KeyValues, depInfo.KeyCopies))
            Next
            Dim ok As Boolean = data.Delete()
            If ok AndAlso data.HasChanges Then ok = data.Save()
            If ownTransaction Then
                If ok Then ds.CommitTransaction() Else ds.RollbackTransaction()
            End If
            Return ok
        Catch
            If ownTransaction AndAlso ds.Transaction IsNot Nothing Then ds.RollbackTransaction()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' SqlClient names the parameters (@p0, ...), so one set serves every copy; ODBC and OLE DB
    ''' bind "?" by position and need the set once per copy.
    ''' </summary>
    Private Function CreateParameters(ds As BaseDataSet, keyValues As Object(), keyCopies As Integer) As List(Of DbParameter)
        Dim result As New List(Of DbParameter)
        If ds.ProviderName = Ixtelix.Data.Core.ProviderName.Sql Then keyCopies = 1
        For i As Integer = 0 To keyValues.Length * keyCopies - 1
            Dim p As DbParameter = CreateDbParameter(ds.ProviderName)
            p.ParameterName = "@p" & (i Mod keyValues.Length)
            p.Value = If(keyValues(i Mod keyValues.Length), DBNull.Value)
            result.Add(p)
        Next
        Return result
    End Function

End Module
