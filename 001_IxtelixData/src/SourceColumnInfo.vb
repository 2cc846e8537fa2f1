' Answers column questions for one loaded table by combining a SourceTableInfo, whose Columns
' dictionary maps each DataTable column name to its first source, with a property list handed in
' by its creator. Column names are resolved through that dictionary, foreign-key checks through
' the property list.
Imports System.Linq.Enumerable
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports Ixtelix.Data.Core

''' <summary>
''' Repräsentiert die Spalten Informationen.
''' </summary>
Public Class SourceColumnInfo

    Private ReadOnly prpList As ReadOnlyCollection(Of PropertyInfo)
    Private _SourceTableInfo As SourceTableInfo

    Friend Sub New(ByVal sourceTableInfo As SourceTableInfo, ByVal prpList As ReadOnlyCollection(Of PropertyInfo))
        If sourceTableInfo Is Nothing Then
            Throw New ArgumentNullException("sourceTableInfo")
        End If

        If prpList Is Nothing Then
            Throw New ArgumentNullException("prpList")
        End If

        _SourceTableInfo = sourceTableInfo
        Me.prpList = prpList
    End Sub

    ''' <summary>
    ''' The source table info which represent the table.
    ''' </summary>
    Public ReadOnly Property SourceTableInfo As SourceTableInfo
        Get
            Return _SourceTableInfo
        End Get
    End Property

    ''' <summary>
    ''' Ermittelt den Tabellenname auf dem die Daten geladen werden.
    ''' </summary>
    Public ReadOnly Property TableName As String
        Get
            ' Nothing when the table reports no source tables, otherwise the first one.
            Return SourceTableInfo.TableName
        End Get
    End Property

    ''' <summary>
    ''' Ermittelt den Spaltennamen der angefragten Eigenschaft.
    ''' </summary>
    Default Public ReadOnly Property ColumnName(ByVal entityName As String) As String
        Get
            If String.IsNullOrWhiteSpace(entityName) Then
                Return Nothing
            End If

            ' The dictionary uses its default comparer, so this lookup is case-sensitive, unlike
            ' IsForeignKey; an unknown or blank name yields Nothing.
            If SourceTableInfo.Columns.ContainsKey(entityName) Then Return SourceTableInfo.Columns(entityName)

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IsForeignKey(ByVal entityName As String) As Boolean
        Get
            If String.IsNullOrWhiteSpace(entityName) Then
                Return False
            End If
            ' Property names are matched ignoring case and the first match is taken; with no
            ' matching property the result is False.
            Dim prp As PropertyInfo = prpList.Where(Function(itm) String.Equals(itm.Name, entityName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()

            If prp IsNot Nothing Then
                Return prp.GetIsForeignKey()
            End If

            Return False
        End Get

    End Property

End Class
