Imports System.Data
Imports System.Collections.ObjectModel

''' <summary>
''' Fields are looked up by name, ignoring case. For ToItemArray, the Index values must cover 0
''' to Count - 1 without gaps.
''' </summary>
Friend NotInheritable Class TableFields
    Inherits Collection(Of TableField)
    ''' <summary>
    '''  Ruft den Wert eines Feldes ab.
    ''' </summary>
    ''' <param name="fieldName">Die Bezeichnung des gesuchten Feldes.</param>
    Default Public ReadOnly Property Item(ByVal fieldName As String) As TableField
        Get
            ' Blank or unknown names return Nothing instead of throwing.
            Return FindByName(fieldName)
        End Get
    End Property

    ''' <summary>
    ''' Initialisiert eine neuen Instanz der <see cref="TableFields" /> Klasse.
    ''' </summary>
    Protected Friend Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Initialisiert eine neuen Instanz der <see cref="TableFields" /> Klasse unter Verwendung von in der Tabelle angegeben Spalten Informationen.
    ''' </summary>
    ''' <param name="columns">Definitionen der Spalten deren Informationen die zu verwendenden Felder haben sollen.
    ''' </param>
    Protected Friend Sub New(ByVal columns As DataColumnCollection)
        MyBase.New()

        If columns Is Nothing Then
            Throw New ArgumentNullException("columns")
        End If

        AddUpdate(columns)

    End Sub

    ''' <summary>
    ''' Erstellt die für Datenbankaktionen verfügbaren <see cref="TableFields" /> unter Verwendung der im <see cref="dataRow" />
    ''' enthaltenen Daten.
    ''' </summary>
    Protected Friend Sub New(ByVal dataRow As DataRow, Optional withoutPrimaryKeys As Boolean = False)
        MyBase.New()

        If dataRow Is Nothing Then
            Throw New ArgumentNullException("dataRow")
        End If

        If dataRow.Table Is Nothing Then
            Throw New InvalidOperationException("dataRow.Table ist nicht instanziert!")
        End If

        LoadFromDataRow(dataRow, withoutPrimaryKeys)

    End Sub

    ''' <summary>
    ''' Aktuallisiert oder fügt in die Auflistung eine Instanz der <see cref="TableField" /> Klasse hinzu.
    ''' </summary>
    ''' <param name="name">Name des neuen Feldes.</param>
    ''' <param name="value">Wert in dem neuen Feld.</param>
    Public Overloads Sub Add(ByVal name As String, ByVal value As Object)

        ' Blank names are rejected because every field is located by name.
        If name Is Nothing OrElse String.IsNullOrWhiteSpace(name) Then _
            Throw New ArgumentException("Es wurde kein Name angegeben!")

        If Exists(name) Then
            Me.Item(name).Value = value
        Else
            Add(New TableField(Count, name, value))
        End If

    End Sub

    ''' <summary>
    ''' Aktuallisiert oder fügt in die Auflistung eine Instanz der <see cref="TableField" /> Klasse hinzu.
    ''' </summary>
    ''' <param name="tableField">Eine <see cref="TableField" /> Instanz.</param>
    Public Overloads Sub Add(ByVal tableField As TableField)

        If tableField Is Nothing Then
            Throw New ArgumentNullException("tableField")
        End If

        ' Contains compares instances, and TableField does not override Equals, so a different
        ' instance with an existing name is not rejected here.
        If Contains(tableField) Then _
            Throw New ArgumentException("Das Tabellenfeld """ & tableField.Name & """ wurde der liste bereits hinzugefügt.")

        MyBase.Add(tableField)

    End Sub

    ''' <summary>
    ''' Aktallisiert die Index für jedes Feld.
    ''' </summary>
    ''' <param name="columns">Spalten die diese Auflistung haben soll.</param>
    ''' <remarks>
    ''' Wenn die Spalten sich bezüglich Name und Position unterschieden, wird die Auflistung an die neuen Spalten angepasst.
    ''' </remarks>
    Public Overloads Sub AddUpdate(ByRef columns As DataColumnCollection)

        If columns Is Nothing Then
            Throw New ArgumentNullException("columns")
        End If

        ' Index follows column order: the first column gets 0, the second 1, and so on.
        Dim iCnt = 0
        ' Indizes an Feldstruktur anpassen.
        For Each dataField As DataColumn In columns
            ' Existing fields keep their values; only Index changes. Fields whose names are
            ' not among the columns keep their old Index.
            If Exists(dataField.ColumnName) Then
                Me.Item(dataField.ColumnName).Index = iCnt
            Else
                Add(New TableField(iCnt, dataField.ColumnName))
            End If
            iCnt += 1
        Next

    End Sub

    ''' <summary>
    ''' Konvertiert diese Auflistung in ein flaches Array.
    ''' </summary>
    ''' <remarks>Der Array Inhalt ist nach der Feldordnung sortiert.</remarks>
    Public Function ToItemArray() As Object()

        ' The array length is Count. An Index outside 0 to Count - 1 throws
        ' IndexOutOfRangeException, and two fields sharing an Index leave the later value.
        ' Example: A (Index 1) = x and B (Index 0) = y give {y, x}.
        Dim lfItems(Count - 1) As Object
        For Each feld As TableField In Me
            lfItems(feld.Index) = feld.Value

        Next

        Return lfItems
    End Function

    ''' <summary>
    ''' Erstellt dieses Sammlung unter Verwendung der Daten die im <see cref="dataRow" /> enthalten sind.
    ''' </summary>
    Public Sub LoadFromDataRow(ByVal dataRow As DataRow, Optional withoutPrimaryKeys As Boolean = False)

        If dataRow Is Nothing Then
            Throw New ArgumentNullException("dataRow")
        End If

        If dataRow.Table Is Nothing Then
            Throw New InvalidOperationException("dataRow.Table ist nicht instanziert!")
        End If

        ' A detached row is put into edit mode before its values are read, and the edit is
        ' left open.
        If dataRow.RowState = DataRowState.Detached Then
            dataRow.BeginEdit()
        End If

        Dim i As Integer = 0
        Dim val As Object

        For Each column As DataColumn In dataRow.Table.Columns
            val = dataRow(column)

            ' Key columns still get a field, with the value Nothing, so positions stay aligned
            ' with the table's columns.
            If withoutPrimaryKeys AndAlso dataRow.Table.IsPrimaryKeyColumn(column.ColumnName) Then
                val = Nothing
            End If

            ' Existing fields are overwritten in place. Fields with no matching column keep
            ' their old Index and Value.
            If Exists(column.ColumnName) Then

                Me.Item(column.ColumnName).Index = i
                Me.Item(column.ColumnName).Value = val


            Else
                Add(New TableField(i, column.ColumnName, val))
            End If
            i += 1
        Next

    End Sub

    ''' <summary>
    ''' Liefert einen Boolean Wert der angibt ob die Eigenschaft bereits hinzugefügt wurde.
    ''' </summary>
    ''' <param name="name">Der Name der Eigenschaft.</param>
    Public Function Exists(ByVal name As String) As Boolean
        ' The name match ignores case.
        If String.IsNullOrWhiteSpace(name) Then
            Return False
        End If
        If Count = 0 Then
            Return False
        End If
        For Each itm In Me
            If String.Equals(itm.Name, name, StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Versucht eine Eigenschaft nach dem Namen in dieser Sammlung zu finden.
    ''' </summary>
    ''' <param name="name">Der Name der Eigenschaft die gesucht werden soll.</param>
    Private Function FindByName(ByVal name As String) As TableField
        If String.IsNullOrWhiteSpace(name) Then
            Return Nothing
        End If
        If Count = 0 Then
            Return Nothing
        End If
        For Each itm In Me
            If String.Equals(itm.Name, name, StringComparison.InvariantCultureIgnoreCase) Then
                Return itm
            End If
        Next
        Return Nothing
    End Function

    Public Overrides Function ToString() As String
        Return "Count=" & Count.ToString
    End Function


End Class
