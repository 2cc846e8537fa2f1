''' <summary>
''' Merkt sich den Filter (die WHERE-Klausel) anhand der InstancenId
''' </summary>
''' <remarks></remarks>
Friend Module FilterStore

    ''' <summary>
    ''' Enthält die Instance-ID als Schlüssel und die WHERE-Klausel als Wert des Eintrages.
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _filterStore As New Dictionary(Of Guid, String)()

    ''' <summary>
    ''' Removes all table filter from the store.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ClearFilterStore()
        ' Drops the filters of all instances, not only one.
        _filterStore.Clear()
    End Sub

    ''' <summary>
    ''' Gibt den Filter für die InstancenId zurück.
    ''' </summary>
    ''' <param name="instanceId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetTableFilter(instanceId As Guid) As String
        ' A read of an unknown id registers an empty filter. Reads therefore grow the store
        ' until RemoveTableFilter or ClearFilterStore runs.
        If Not _filterStore.ContainsKey(instanceId) Then
            _filterStore.Add(instanceId, "")
        End If
        Return _filterStore(instanceId)
    End Function

    ''' <summary>
    ''' Setzt den Filter für die InstancenId
    ''' </summary>
    ''' <param name="instanceId">InstancenId der DataTableObject</param>
    ''' <remarks></remarks>
    Friend Sub SetTableFilter(instanceId As Guid, filter As String)
        ' Insert-or-replace: the last filter set for an id wins, and Nothing is stored as
        ' given.
        If _filterStore.ContainsKey(instanceId) Then
            _filterStore(instanceId) = filter
        Else
            _filterStore.Add(instanceId, filter)
        End If

    End Sub

    ''' <summary>
    ''' Löscht den Eintrag des Filters der InstancenId
    ''' </summary>
    ''' <param name="instanceId">InstancenId der DataTableObject</param>
    ''' <remarks></remarks>
    Friend Sub RemoveTableFilter(instanceId As Guid)
        ' An unknown id is ignored rather than an error.
        If _filterStore.ContainsKey(instanceId) Then _filterStore.Remove(instanceId)
    End Sub


End Module
