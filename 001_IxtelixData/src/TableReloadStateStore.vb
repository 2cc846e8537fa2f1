''' <summary>
''' Remembers, per table name and normalized filter, whether that table's data must be reloaded.
''' GetTableReloadState reports True for any combination not seen before, and SetTableReloadState
''' records a new value. SetTableReloadStateOverall flags every known combination at once, and
''' RemoveTableReloadState drops all filter variants of one table. The state lives in a process-wide
''' dictionary shared by every caller.
''' </summary>
Friend Module TableReloadStateStore

    ''' <summary>
    ''' Key is the table name, plus a line feed and the filter without spaces or line breaks. A key not yet
    ''' seen counts as needing a reload.
    ''' </summary>
    Private ReadOnly _tableReloadState As New Dictionary(Of String, Boolean)

    Friend Function GetTableReloadState(ByVal dataTableName As String,
                                       ByVal filterString As String) As Boolean

        If String.IsNullOrWhiteSpace(dataTableName) Then Throw New ArgumentNullException("dataTableName")

        Dim key As String = CreateKey(dataTableName, filterString)
        ' The default is stored, not just returned, so the key then also takes part in
        ' SetTableReloadStateOverall and RemoveTableReloadState.
        If Not _tableReloadState.ContainsKey(key) Then _tableReloadState.Add(key, True)
        Return _tableReloadState.Item(key)

    End Function

    Friend Sub SetTableReloadState(ByVal dataTableName As String,
                                  ByVal filterString As String,
                                  ByVal value As Boolean)

        If String.IsNullOrWhiteSpace(dataTableName) Then Throw New ArgumentNullException("dataTableName")

        Dim key As String = CreateKey(dataTableName, filterString)
        If Not _tableReloadState.ContainsKey(key) Then _tableReloadState.Add(key, value) : Return
        _tableReloadState.Item(key) = value

    End Sub

    Friend Sub SetTableReloadStateOverall(ByVal value As Boolean)

        If _tableReloadState.Count = 0 Then Return
        Dim i As Integer
        ' Keys(i) resolves to a LINQ positional lookup that enumerates from the start on each
        ' step, so values are updated outside any open enumerator, and the cost grows with the
        ' square of the key count.
        For i = _tableReloadState.Count - 1 To 0 Step -1
            If i >= _tableReloadState.Count Then Continue For
            _tableReloadState.Item(_tableReloadState.Keys(i)) = value
        Next

    End Sub

    ''' <summary>
    ''' Löscht alle Tabellen aus TableReloadState
    ''' zum entsprechenden Tabellen-Namen
    ''' </summary>
    Friend Sub RemoveTableReloadState(ByVal dataTableName As String)

        Dim query As IEnumerable(Of KeyValuePair(Of String, Boolean))
        query = _tableReloadState.Where(Function(itm) String.Equals(GetTblNameFromKey(itm.Key),
                                                                    dataTableName,
                                                                    StringComparison.CurrentCultureIgnoreCase))
        ' The keys whose table part matches case-insensitively are copied to a list first, because
        ' removing entries while enumerating the dictionary would throw.
        Dim liste As List(Of String) = query.Select(Function(itm) itm.Key).ToList
        Dim key As String
        For Each key In liste
            _tableReloadState.Remove(key)
        Next
    End Sub

    Friend Sub ClearTableReloadState()
        _tableReloadState.Clear()
    End Sub

    Private Function CreateKey(ByVal dataTableName As String,
                              ByVal filterString As String) As String
        If String.IsNullOrWhiteSpace(dataTableName) Then Throw New ArgumentNullException("dataTableName")
        ' A blank or whitespace-only filter gives the bare table name as the key, so it shares
        ' state with the unfiltered entry.
        If String.IsNullOrWhiteSpace(filterString) Then Return dataTableName
        ' Example: "Kunde" with "Ort = 1" gives "Kunde" & vbLf & "Ort=1", so filters differing only in
        ' whitespace share one state.
        Dim filterStrKey As String = filterString.Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "")
        Return $"{dataTableName}{vbLf}{filterStrKey}"
    End Function

    Private Function GetTblNameFromKey(ByVal key As String) As String
        If String.IsNullOrWhiteSpace(key) Then Return Nothing
        ' CreateKey strips every line feed from the filter, so the last one in a key is always the
        ' separator.
        If key.IndexOf(ControlChars.Lf) > -1 Then
            ' Example: "Kunde" & vbLf & "Ort=1" gives "Kunde".
            Return key.Substring(0, key.LastIndexOf(ControlChars.Lf))
        Else
            Return key
        End If
    End Function

End Module
