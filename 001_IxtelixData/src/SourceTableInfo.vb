Imports System.Data
Imports Ixtelix.DataAdapter
Imports Ixtelix.Core

''' <summary>
''' Ermittelt die Tabellenbezogenen Informationen anhand eines DataTable-Objektes.
''' </summary>
Public Class SourceTableInfo

    ''' <summary>
    ''' The table is read only during construction. Later column changes are not reflected in
    ''' Columns or TableName.
    ''' </summary>
    Private ReadOnly dt As DataTable

    ''' <summary>
    ''' Repräsentiert die Source-Informationen der Tabelle laut CustomClassAttribute bzw Where-Statement.
    ''' </summary>
    ''' <param name="dataTable">Die Table auf die die Source Informationen ermittelt werden sollen.</param>
    Friend Sub New(ByVal dataTable As DataTable, ByVal whereStmtForExport As String)

        If dataTable Is Nothing Then
            Throw New ArgumentNullException("dataTable")
        End If

        dt = dataTable
        _WhereStatementForExport = whereStmtForExport

        ' Must run after dt is assigned. It fills tblSources and _colNames exactly once.
        InitSourceInfo()

    End Sub

    ''' <summary>
    ''' Liefert den Quell-Tabellennamen. 
    ''' </summary>
    Public ReadOnly Property TableName As String
        Get
            ' Returns Nothing when the table has no source names. Otherwise only the first one
            ' is reported.
            If tblSources.Length = 0 Then Return Nothing
            Return tblSources(0)
        End Get
    End Property

    Private tblSources As String()

    ''' <summary>
    ''' Ruft das Where statemt ab dawelches für den Export verwendet wird (z.B. SystemId = 5).
    ''' </summary>
    Public ReadOnly Property WhereStatementForExport As String

    ''' <summary>
    ''' Keys are DataTable column names and values are each column's first source name. Lookups
    ''' use the default, case-sensitive comparer.
    ''' </summary>
    Private ReadOnly _colNames As New Dictionary(Of String, String)

    ''' <summary>
    ''' Die Spalten Namen
    ''' </summary>
    Public ReadOnly Property Columns As Dictionary(Of String, String)
        Get
            Return _colNames
        End Get
    End Property

    Private Sub InitSourceInfo()
        'Quell-Tabellen-Namen laden
        tblSources = dt.GetSourceItems()

        'Spalten Namen in Cache laden
        For Each dc As DataColumn In dt.Columns
            _colNames.Add(dc.ColumnName, dc.GetSource(0))
        Next

    End Sub
End Class
