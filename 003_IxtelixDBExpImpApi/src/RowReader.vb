Imports System.IO
Imports Ixtelix.Core

''' <summary>
''' Reads the "V" lines of one table from a dump file in batches, either streaming from an open
''' reader or from rows cached in memory by the constructor.
''' </summary>
Friend Class RowReader
  Implements IDisposable

  Private Structure DumpRow
    Public Sub New(lineNbr As Integer, lineType As Char, ByVal valueList As List(Of String))
      Me.LineNbr = lineNbr
      Me.LineType = lineType
      Me.ValueList = valueList
    End Sub

    Public ReadOnly Property LineNbr As Integer
    Public ReadOnly Property LineType As Char
    Public ReadOnly Property ValueList As List(Of String)

  End Structure

  Public ReadOnly dataDumpFile As DataDumpFile
  Public ReadOnly impTable As ImportData
  Private ReadOnly dumpRows As New List(Of DumpRow)
  Private ReadOnly cachingAllRows As Boolean
  Private ReadOnly reader As StreamReader
  Public dt As DataTable
  Private curPos As Integer
  Private lineCount As Integer

  ''' <summary>
  ''' Liest die Werte einer angegeben Tabelle aus einer DMP-Datei.
  ''' </summary>
  Friend Sub New(ByVal dataDumpFile As DataDumpFile, ByVal impTable As ImportData, Optional cachingAllRows As Boolean = False)
    If dataDumpFile Is Nothing Then
      Throw New ArgumentNullException(NameOf(dataDumpFile))
    End If

    If impTable Is Nothing Then
      Throw New ArgumentNullException(NameOf(impTable))
    End If

    Me.dataDumpFile = dataDumpFile
    Me.impTable = impTable
    Me.cachingAllRows = cachingAllRows

    ' In cached mode every row is loaded here and no reader is kept open, so the streaming
    ' branches below must never run for this instance.
    If cachingAllRows Then
      Me.LoadRowsToList()
      Return
    End If

    Me.reader = dataDumpFile.OpenForRead()
  End Sub

#Region "Eigenschaften"

  Public ReadOnly Property ReadingInProgress As Boolean

  Public ReadOnly Property DataTable As DataTable
    Get
      Return Me.dt
    End Get
  End Property

  ''' <summary>
  ''' This is the requested row count clamped to RowCount, not the number of rows actually added to
  ''' the table.
  ''' </summary>
  Public ReadOnly Property CountOfReadedRows As Integer
    Get
      Return Me.curPos
    End Get
  End Property

#End Region

#Region "Methoden"

#Region "Lesen der Datentypen"

  ''' <summary>
  ''' Liest die Spaltenwerte dem Zeilentyp "V" aus einer DMP-Datei
  ''' und ermöglicht später über die Methode "ReadDataNextRows" schrittweise in die Tabelle "ImportData" zu importieren.
  ''' </summary>
  Friend Sub ReadDataStart()
    ' Only one read pass at a time; ReadDataEnd must run before starting another.
    If Me.ReadingInProgress Then
      Throw New InvalidOperationException("Beenden Sie zuerst den zuvor gestarteten Lese-Prozess.")
    End If

    Me._ReadingInProgress = True
    Me.curPos = 0

    If Not Me.cachingAllRows Then
      Me.lineCount = 0

      ' Überspringen der Zeilen bis zur Datenzeilen-Beginn
      While Not Me.reader.EndOfStream
        Me.reader.ReadLine()
        Me.lineCount += 1
        If Me.lineCount = (Me.impTable.ValueStartLine - 1) Then
          Exit While
        End If
      End While
    End If

    ' A new table is created for each pass; ReadDataEnd disposes it.
    Me.dt = Me.impTable.CreateDataTable()

  End Sub

  ''' <summary>
  ''' Befüllt den Inhalt der erzeugten Werte-Tabelle nach dem Aufruf der Funktion "ReadDataStart",
  ''' nach der angegebenen Anzahl. Der Rückgabe-Wert gibt dabei an, ob der letzte Datensatz erreicht wurde.
  ''' True = Wenn der letzte Datensatz erreicht wurde.
  ''' False = Wenn der letzte Datensatz noch nicht erreicht wurde.
  ''' </summary>
  Friend Function ReadDataNextRows(ByVal count As Integer) As Boolean
    If Not Me.ReadingInProgress Then
      Throw New InvalidOperationException("Bevor Sie dies Methode ausführen können müssen Sie ReadDataStart aufrufen.")
    End If

    ' A count of zero or less is treated as 1.
    If count <= 0 Then
      count = 1
    End If

    ' Each call replaces the previous batch, so the caller must take the rows out of DataTable
    ' before the next call.
    dt.Clear()

    If Not Me.cachingAllRows Then
      ' In streaming mode dumpRows holds only the current batch; in cached mode it holds all rows
      ' and is never cleared here.
      Me.dumpRows.Clear()

      For i As Integer = 0 To count - 1
        If Me.reader.EndOfStream Then
          Exit For
        End If

        Dim line As String = Me.reader.ReadLine()
        Me.lineCount += 1

        ' True means ValueEndLine was reached, so the next table's lines are not read.
        If LoadRowToList(line, Me.lineCount) Then
          Exit For
        End If
      Next

      Me.LoadRowsToDt(ref_dt:=dt, rows:=dumpRows)

    Else
      ' Daten aus einem Cache auslesen
      If Me.curPos = 0 Then
        Me.LoadRowsToDt(ref_dt:=dt, rows:=Me.dumpRows.Take(count))
      Else
        Me.LoadRowsToDt(ref_dt:=dt, rows:=Me.dumpRows.Skip(Me.curPos).Take(count))
      End If
    End If

    ' The position advances by count even if fewer rows were read. For example, with RowCount 250
    ' and count 100 it goes 100, 200, then 300 clamped to 250, and the third call returns True.
    Me.curPos += count
    If Me.curPos > Me.impTable.RowCount Then
      Me.curPos = Me.impTable.RowCount
    End If

    Return Me.curPos >= Me.impTable.RowCount
  End Function

  ''' <summary>
  ''' Lädt die Schlüsselwerte eines Wörterbuchs aus dem Datentabellen-Typ "Detail",
  ''' einer DMP-Datei nach der angegebenen Anzahl und schreibt diese in das Wörterbuch 
  ''' <see cref="DataDumpFile.NewlyGeneratedKeys" />. Der Rückgabe-Wert gibt dabei an,
  ''' ob der letzte Datensatz erreicht wurde.
  ''' True = Wenn der letzte Datensatz erreicht wurde.
  ''' False = Wenn der letzte Datensatz noch nicht erreicht wurde.
  ''' </summary>
  Friend Function ReadKeysNextRows(ByVal count As Integer) As Boolean
    If Not Me.ReadingInProgress Then
      Throw New InvalidOperationException("Bevor Sie dies Methode ausführen können müssen Sie ReadDataStart aufrufen.")
    End If

    If count <= 0 Then
      count = 1
    End If

    dt.Clear()
    If Not Me.cachingAllRows Then
      Me.dumpRows.Clear()

      For i As Integer = 0 To count - 1
        If Me.reader.EndOfStream Then
          Exit For
        End If

        Dim line As String = Me.reader.ReadLine()
        Me.lineCount += 1

        If LoadRowToList(line, Me.lineCount) Then
          Exit For
        End If
      Next

      Me.LoadKeysToDictionary(rows:=dumpRows)

    Else
      ' Daten aus einem Cache auslesen
      If Me.curPos = 0 Then
        Me.LoadKeysToDictionary(rows:=Me.dumpRows.Take(count))
      Else
        Me.LoadKeysToDictionary(rows:=Me.dumpRows.Skip(Me.curPos).Take(count))
      End If
    End If

    Me.curPos += count
    If Me.curPos > Me.impTable.RowCount Then
      Me.curPos = Me.impTable.RowCount
    End If

    Return Me.curPos >= Me.impTable.RowCount
  End Function

  ''' <summary>
  ''' Beendet das schrittweise auslesen der DMP-Datei.
  ''' </summary>
  Friend Sub ReadDataEnd()
    If Not Me.ReadingInProgress Then
      Throw New InvalidOperationException("Bevor Sie dies Methode ausführen können müssen Sie ReadDataStart aufrufen.")
    End If

    Me._ReadingInProgress = False

    ' In cached mode this empties the rows loaded by the constructor, so a later ReadDataStart
    ' finds nothing to read.
    Me.dumpRows.Clear()
    If dt IsNot Nothing Then
      dt.Clear()
      dt.Dispose()
    End If

    dt = Nothing
    Me.curPos = 0
  End Sub

#End Region

#Region "Methoden - private"

  ''' <summary>
  ''' Ladet alle Werte eines Datentypen in eine generische Liste der Objekte
  ''' <seealso cref="DumpRow" />
  ''' </summary>
  Private Function LoadRowsToList() As List(Of DumpRow)
    If Me.impTable Is Nothing Then
      Return Nothing
    End If

    ' This opens a second stream, separate from the field reader used in streaming mode.
    Using reader As StreamReader = Me.dataDumpFile.OpenForRead()
    Dim lineCount As Integer
    Me.dumpRows.Clear()

    While Not reader.EndOfStream
      Dim line As String = reader.ReadLine()
      lineCount += 1
      If Me.LoadRowToList(line, lineCount) Then
        Exit While
      End If
    End While
    End Using

    Return Me.dumpRows
  End Function

  ''' <summary>
  ''' Fügt einen Datensatz zur Liste aller Datensätze hinzu.
  ''' </summary>
  ''' <returns>
  ''' True      = Wenn die Grenze für die Werte erreicht worden ist.
  ''' False     = Wenn die Grenze für die Werte noch nicht erreicht wurde.
  ''' </returns>
  Private Function LoadRowToList(ByVal line As String, ByVal lineCount As Integer) As Boolean
    ' Only lines inside ValueStartLine..ValueEndLine are kept. Blank lines in that range are
    ' counted but skipped, and any other line type there throws.
    If lineCount >= Me.impTable.ValueStartLine AndAlso lineCount <= Me.impTable.ValueEndLine Then
      If Not String.IsNullOrWhiteSpace(line) Then
        Dim lineType As Char
        Dim valueList As List(Of String) = Me.dataDumpFile.LineToList(line, lineType)

        If lineType = "V"c Then
          Me.dumpRows.Add(New DumpRow(lineCount, lineType, valueList))
        Else
          Throw New InvalidOperationException("Es wurde keine Datenzeile gelesen, sondern den LineTyp: " & lineType)
        End If
      End If

      ' Returns True at ValueEndLine even when that line is blank.
      If lineCount = Me.impTable.ValueEndLine Then
        Return True
      End If
    End If

    Return False
  End Function

  ''' <summary>
  ''' Liest aus der demgegegebenen Liste die Werte entsprechend den Paramartern aus
  ''' und schreibt diese in <paramref name="ref_dt" />.
  ''' </summary>
  Private Sub LoadRowsToDt(ByRef ref_dt As DataTable, ByVal rows As IEnumerable(Of DumpRow))
    If ref_dt Is Nothing Then
      Throw New ArgumentNullException(NameOf(ref_dt))
    End If

    If rows Is Nothing Then
      Throw New ArgumentNullException(NameOf(rows))
    End If

    ' A column whose value InsertValueToRow rejects is recorded here and left out for the
    ' remaining rows of this batch only.
    Dim columnsToSkip As New List(Of Integer)

    For Each row As DumpRow In rows
      If row.ValueList.Count = 0 Then
        ' Zeile überspringen
        Continue For
      End If

      ' Loads this row's values into the details of impTable, which the loop below reads.
      Me.impTable.UpdateValues(row.ValueList)

      Dim oldKeyValue As String = Nothing
      Dim newRow As DataRow = ref_dt.NewRow()
      newRow.BeginEdit()

      Dim index As Integer ' Index einer DataTable ist IMMER bei 0 Beginnend.
      For Each importDataDetail As ImportDataDetail In Me.impTable
        If Me.IsColumnToSkip(columnsToSkip, importDataDetail) Then
          Continue For
        End If

        ' Only the first primary key column is replaced. oldKeyValue reaches ReadBinData only if
        ' the key column comes before the binary column in impTable; otherwise it is still
        ' Nothing.
        If importDataDetail.ColumnName = Me.impTable.PrimaryKey(0) Then
          ' Den alten Schlüsselwert auslesen
          oldKeyValue = importDataDetail.Value

          ' Den alten SCHLÜSSELWERT mit einem NEUEM ersetzen und den Wert im Wörterbuch aktualisieren
          importDataDetail.Value = Me.dataDumpFile.NewlyGeneratedKeys(importDataDetail.Value)
        End If

        If importDataDetail.IsBinary Then
          ' Binär Daten als Byte-Array einlesen
          Dim binData As Byte() = Me.dataDumpFile.ReadBinData(impTable, oldKeyValue, importDataDetail.ColumnName)
          newRow.Item(index) = binData
          index += 1

        Else
          ' Alle anderen Datentypen normal einlesen.
          Dim columnValue As Object = importDataDetail.ConvertValueToDbValue()
          If columnValue.GetType().IsGuid() Then
            columnValue = Me.ValidateKey(CType(columnValue, Guid), importDataDetail.ColumnName)
          End If

          ' Die Werte der Zeile einfügen.
          If Not InsertValueToRow(newRow, index, columnValue) Then
            columnsToSkip.Add(importDataDetail.Index)
          End If
        End If
      Next

      newRow.EndEdit()
      ref_dt.Rows.Add(newRow)

      ' Index wieder auf 0 stellen, da es jetzt für die nächste Zeile weitergeht
      index = 0
    Next

    ' Added rows end in RowState Unchanged.
    ref_dt.AcceptChanges()
  End Sub

  ''' <summary>
  ''' Lädt die Schlüsselwerte eines Wörterbuchs aus dem Datentabellen-Typ "Detail",
  ''' der angegeben Liste und schreibt diese in das Wörterbuch <see cref="DataDumpFile.NewlyGeneratedKeys" />.
  ''' </summary>
  Private Sub LoadKeysToDictionary(ByVal rows As IEnumerable(Of DumpRow))
    If rows Is Nothing Then
      Throw New ArgumentNullException(NameOf(rows))
    End If

    For Each row As DumpRow In rows
      If row.ValueList.Count = 0 Then
        ' Zeile überspringen
        Continue For
      End If

      Me.impTable.UpdateValues(row.ValueList)
      For Each idd As ImportDataDetail In Me.impTable
        ' Only the first primary key column gets a new key. These keys must be registered here
        ' before LoadRowsToDt looks them up.
        If idd.ColumnName = Me.impTable.PrimaryKey(0) Then

          ' Den alten SCHLÜSSELWERT mit einem NEUEM ersetzen und den Wert im Wörterbuch aktualisieren.
          Dim newKey As String = Guid.NewGuid().ToString()
          Me.dataDumpFile.NewlyGeneratedKeys.Add(idd.Value, newKey)

          ' Dieser Wert muss NUR EINMAL pro Zeile eingelesen werden.
          Exit For
        End If
      Next
    Next
  End Sub

#End Region

#End Region

#Region "IDisposable Support"

  Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

  ''' <summary>
  ''' Besides the table and the cached rows, this also closes the reader that was opened for
  ''' streaming mode.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        ' Verwalteten Status (verwaltete Objekte) freigeben.
        If Me.dt IsNot Nothing Then
          Me.dt.Clear()
          Me.dt.Dispose()
        End If

        If Me.dumpRows IsNot Nothing Then
          Me.dumpRows.Clear()
        End If

        Me.curPos = 0
        If Me.reader IsNot Nothing Then
          Me.reader.Dispose()
        End If

      End If

      Me.disposedValue = True
    End If
  End Sub

  ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

#End Region

End Class
