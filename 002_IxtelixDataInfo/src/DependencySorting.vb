' Orders the tables of a DatabaseInfo by their foreign-key dependencies, so that referenced tables
' come before the tables that reference them. Each root table starts its own group. A depth-first
' walk then follows every key from the referenced table to the referencing table. The walk stamps
' a group number, a level and a running sort position on each ShemaTable it reaches. The two
' module fields hold the walk's visited names and call count, and only the list overload of
' GetHierarchy resets them, before each root. Self-referencing keys are ignored throughout, and
' table names match without regard to case.
Imports System.Collections.ObjectModel
Imports Ixtelix.Data
Imports Ixtelix.Data.Core

''' <summary>
''' Anschließend auf die Datenbank-Struktur angewendes Sortierverfahren.
''' </summary>
Public Module DependencySorting

    ''' <summary>
    ''' Counts recursive GetHierarchy calls for the current root; it is set back to zero before each
    ''' root walk.
    ''' </summary>
    Private iterationCount As Integer
    ''' <summary>
    ''' Holds the names already entered during the current root's walk. A second visit returns at
    ''' once, which ends cycles and stops a table reached by two paths from having its subtree
    ''' walked twice.
    ''' </summary>
    Private iterationTables As New List(Of String)

#Region "GetTablesWithoutRelations"

    ''' <summary>
    ''' Get a list with all Tables without 1:n, 0/1:n or 0/1:1/0/1 Relation
    ''' </summary>
    ''' <param name="dbInfo">Database-Info</param>
    Public Function GetTablesWithoutRelations(ByVal dbInfo As DatabaseInfo) As List(Of ShemaTable)

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        ' A table counts as unrelated when GetForeignKeys yields Nothing or an empty collection
        ' for its name; the result keeps the order of ShemaTables.
        Return dbInfo.ShemaTables.Where(
            Function(itm)
                Return Not HasRelations(dbInfo, itm)
            End Function).
        ToList

    End Function

    ''' <summary>
    ''' Returns true, if the table has a relation to another table.
    ''' </summary>
    ''' <param name="dbInfo">Beinhaltet die Datenbank-Informationen.</param>
    ''' <param name="table">Table</param>
    Private Function HasRelations(ByVal dbInfo As DatabaseInfo, ByVal table As ShemaTable) As Boolean

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim fks As ReadOnlyCollection(Of ForeignKey) = dbInfo.GetForeignKeys(table.Name)

        If Not fks Is Nothing AndAlso fks.Count > 0 Then
            HasRelations = True
        Else
            HasRelations = False
        End If

    End Function

#End Region

#Region "Find Dependent Tables"

    ''' <summary>
    ''' Gets a list of all tables from the specified table, which 
    ''' must dealt with before (sorting by dependency).
    ''' </summary>
    Public Function FindDependentTables(ByVal dbInfo As DatabaseInfo, ByVal tableName As String) As List(Of ShemaTable)

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        ' Empty or whitespace-only names are rejected with the same exception type as Nothing.
        If String.IsNullOrWhiteSpace(tableName) Then
            Throw New ArgumentNullException(NameOf(tableName))
        End If

        Dim result As List(Of ShemaTable)
        Dim tbl = dbInfo.ShemaTables.Find(tableName)

        If tbl Is Nothing Then
            Throw New InvalidOperationException(String.Format("Die Tabelle {0} konnte nicht gefunden werden.", tableName))
        End If

        Dim dummyList As New List(Of ShemaTable)

        'Wenn angegebene PK-Tabelle (1. Ebene)
        If IsPKTable(dbInfo, tableName) Then
            ' Another table references this one, so it becomes the only root, and the walk stamps
            ' it and every table that depends on it, directly or indirectly.
            Dim list As New List(Of ShemaTable)
            list.Add(tbl)
            result = GetHierarchy(dbInfo, list)
        Else
            'Tabelle kann bereits bearbeitet werden (2. Ebene)
            tbl.HierarchyGrpNr = 1
            ' No other table references this one, so it needs no walk and is returned alone as the
            ' first entry of group 1.
            tbl.HierarchyLevel = 1
            tbl.SortedByDependency = 1
            dummyList.Add(tbl)

            result = dummyList
        End If

        Return result

    End Function

#End Region

#Region "GetHierarchy"

    Public Function GetHierarchy(ByVal dbInfo As DatabaseInfo) As List(Of ShemaTable)

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        ' Roots are the tables that reference no other table, already ordered by List.Sort.
        Return GetHierarchy(dbInfo, GetIsNotFKTables(dbInfo))

    End Function

    ''' <summary>
    ''' Returns a collection with the elements in ascending hierarchy order dependent.
    ''' </summary>
    ''' <param name="dbInfo">Beinhaltet die Datenbank-Informationen.</param>
    ''' <param name="tableList">Liste aller anfänglichen Tabellen, für die eine Sortierung gewünscht ist.</param>
    Private Function GetHierarchy(ByVal dbInfo As DatabaseInfo, ByVal tableList As List(Of ShemaTable)) As List(Of ShemaTable)

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        Dim list As New List(Of ShemaTable)
        Dim sortedRows As Integer = 0
        Dim grpNr As Integer = 0

        ' Each root gets its own group number and the next sort position. sortedRows is passed
        ' ByRef, so the positions taken by a root's descendants come before the next root is
        ' numbered.
        For Each tbl As ShemaTable In tableList
            'diese Tabelle in result-Liste übertragen
            sortedRows += 1
            grpNr += 1

            tbl.HierarchyGrpNr = grpNr
            tbl.HierarchyLevel = 1 'die ersten (übergebenen) Tabellen haben diese Ebene
            tbl.SortedByDependency = sortedRows
            list.Add(tbl)

            ' The visited set is per root, so a table that depends on two roots is walked again
            ' under the second root and its level and position are overwritten, while the list
            ' still keeps one entry.
            iterationCount = 0
            iterationTables.Clear()
            ' False means the root has no referencing tables, so level 0 marks it as standing
            ' alone and keeps it out of the level renumbering below.
            If Not GetHierarchy(dbInfo, tbl, list, sortedRows, 1, grpNr) Then
                'Falls kein "up" mehr (letzte Ebene erreicht)
                tbl.HierarchyLevel = 0
            End If
        Next

        'nach Dependencies bestimmen
        sortedRows = 0
        ' Positions can repeat or jump when a table is stamped more than once, so they are
        ' renumbered densely from 1 in their current order; OrderBy is stable, so ties keep list
        ' order.
        For Each tblItem In list.OrderBy(Function(itm) itm.SortedByDependency)
            sortedRows += 1
            tblItem.SortedByDependency = sortedRows
        Next

        'abwärtige Ebenen umstellen (aufwärts)
        Dim maxLvl As Integer = 0
        Dim levels As Integer = 0
        ' Compresses the levels in use into consecutive numbers and leaves 0 alone: levels 0, 1,
        ' 3, 3, 5 become 0, 1, 2, 2, 3.
        For Each tblItem In list.OrderBy(Function(itm) itm.HierarchyLevel)
            If Not tblItem.HierarchyLevel = 0 Then
                If Not maxLvl = tblItem.HierarchyLevel Then
                    maxLvl = tblItem.HierarchyLevel
                    levels += 1
                End If
                tblItem.HierarchyLevel = levels
            End If
        Next

        ' The returned order comes from ShemaTable's own comparison; the loops above only set
        ' fields on the tables.
        list.Sort()

        GetHierarchy = list

    End Function

    ''' <summary>
    ''' Besindet die Tabellen, welche aufgrund ihrer Abhängigkeit
    ''' für die Sortierung relevant sind (ist vorab zu tun).
    ''' </summary>
    Private Function GetHierarchy(ByVal dbInfo As DatabaseInfo, ByVal tbl As ShemaTable, ByVal result As List(Of ShemaTable), ByRef curSort As Integer, ByVal level As Integer, ByVal grpNr As Integer) As Boolean

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        If tbl Is Nothing Then
            Throw New ArgumentNullException(NameOf(tbl))
        End If

        If result Is Nothing Then
            Throw New ArgumentNullException(NameOf(result))
        End If

        iterationCount += 1

        If iterationTables.Contains(tbl.Name) Then
            Return False
        Else
            iterationTables.Add(tbl.Name)
        End If

        ' Children are the tables whose foreign keys point at tbl.
        Dim tblList As List(Of ShemaTable) = GetFKTables(dbInfo, tbl)

        ' A leaf returns False. Recursive callers ignore this result, and only the root's caller
        ' uses it.
        If Not tblList.Count > 0 Then
            Return False
        End If

        For Each item As ShemaTable In tblList
            ' curSort advances for every child, even one already visited, so each stamping gets a
            ' later position than its parent's.
            curSort += 1 'erhöhen, um Position in SortedByDependency zu erhalten.

            ' The group is set only while it is not yet positive, so the first root to reach a
            ' table keeps it.
            If item.HierarchyGrpNr <= 0 Then
                item.HierarchyGrpNr = grpNr
            End If

            ' A table that already has a level, from another path or an earlier root, is placed
            ' one below its deepest referenced table: if B references A at level 1 and C at level
            ' 3, B becomes level 4.
            If item.HierarchyLevel > 0 Then
                'oberste Table des Zweiges suchen
                Dim refTbls As List(Of ShemaTable)
                Dim maxLevel As Integer = 0
                refTbls = GetPKTables(dbInfo, item)

                'den höchsten Level ermitteln
                For Each itm As ShemaTable In refTbls
                    If itm.HierarchyLevel > maxLevel Then
                        maxLevel = itm.HierarchyLevel
                    End If
                Next
                item.HierarchyLevel = maxLevel + 1
            Else
                ' A child of a level 1 root gets level 2, and that child's child gets level 3.
                item.HierarchyLevel = level + 1
            End If
            item.SortedByDependency = curSort

            ' A table met again is updated in place and is not added twice.
            If Not result.Contains(item) Then
                result.Add(item)
            End If
            ' The call returns False at once if this child was already visited under the current
            ' root, which is where cycles end.
            GetHierarchy(dbInfo, item, result, curSort, level + 1, grpNr)
        Next

        Return True

    End Function

#End Region

#Region "GetIsNotFKTables"

    ''' <summary>
    ''' Returns all table which are not in an FK relation.
    ''' </summary>
    Public Function GetIsNotFKTables(ByVal dbInfo As DatabaseInfo) As List(Of ShemaTable)

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        Dim list As New List(Of ShemaTable)

        For Each item As ShemaTable In dbInfo.ShemaTables
            ' Keeps the tables that reference no other table; a key on a table that points at
            ' itself does not count.
            If Not IsFKTable(dbInfo, item.Name) Then
                list.Add(item)
            End If
        Next

        list.Sort()
        Return list

    End Function

#End Region

#Region "GetIsNotPKTables"

    ''' <summary>
    ''' Returns all table which are not in an PK relation.
    ''' </summary>
    Public Function GetIsNotPKTables(ByVal dbInfo As DatabaseInfo) As List(Of ShemaTable)

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        Dim list As New List(Of ShemaTable)

        For Each item As ShemaTable In dbInfo.ShemaTables
            If Not IsPKTable(dbInfo, item.Name) Then
                list.Add(item)
            End If
        Next

        list.Sort()
        Return list

    End Function

#End Region

#Region "IsFKTable"

    ''' <summary>
    ''' Prüft ob die Tabelle in mindest einer FK-Relation vorkommt.
    ''' </summary>
    Private Function IsFKTable(ByVal dbInfo As DatabaseInfo, ByVal tblName As String) As Boolean

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        Return dbInfo.ForeignKeys.Where(
            Function(itm)
                ' The first test drops self-referencing keys, and the name test ignores case under
                ' the current culture.
                Return itm.PKTableName <> itm.FKTableName AndAlso String.Equals(itm.FKTableName, tblName, StringComparison.CurrentCultureIgnoreCase)
            End Function).Count > 0
    End Function

#End Region

#Region "IsPKTable"

    ''' <summary>
    ''' Prüft ob die Tabelle in mindest einer PK-Relation vorkommt.
    ''' </summary>
    Friend Function IsPKTable(ByVal dbInfo As DatabaseInfo, ByVal tblName As String) As Boolean

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        Return dbInfo.ForeignKeys.Where(
            Function(itm)
                ' This is the same test as IsFKTable but on the referenced side: it is true when
                ' another table's key points at tblName.
                Return itm.PKTableName <> itm.FKTableName AndAlso String.Equals(itm.PKTableName, tblName, StringComparison.CurrentCultureIgnoreCase)
            End Function).Count > 0
    End Function

#End Region

#Region "Get FK Tables and PK Tables"

    ''' <summary>
    ''' Gets a list of all referenced tables.
    ''' </summary>
    Private Function GetFKTables(ByVal dbInfo As DatabaseInfo, ByVal pkTable As ShemaTable) As List(Of ShemaTable)

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        If pkTable Is Nothing Then
            Throw New ArgumentNullException(NameOf(pkTable))
        End If

        Dim result As New List(Of ShemaTable)
        GetFKTables = result

        If dbInfo.ForeignKeys.Count = 0 Then Exit Function

        ' Collects the referencing table name of every key that targets pkTable, so a table with
        ' several such keys appears here several times.
        Dim names As List(Of String) = (
            From fk In dbInfo.ForeignKeys
            Where fk.FKTableName <> fk.PKTableName AndAlso String.Equals(fk.PKTableName, pkTable.Name, StringComparison.CurrentCultureIgnoreCase)
            Select fk.FKTableName).ToList

        If names Is Nothing Then Exit Function
        If names.Count = 0 Then Exit Function

        For Each tableName As String In names
            ' Names with no matching ShemaTable are skipped and duplicates are dropped, so each
            ' child is returned once.
            Dim itm = dbInfo.ShemaTables.Find(tableName)
            If Not itm Is Nothing AndAlso Not result.Contains(itm) Then
                result.Add(itm)
            End If
        Next

    End Function

    ''' <summary>
    ''' Gets a list of all referenced tables.
    ''' </summary>
    Private Function GetPKTables(ByVal dbInfo As DatabaseInfo, ByVal fkTable As ShemaTable) As List(Of ShemaTable)

        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        If fkTable Is Nothing Then
            Throw New ArgumentNullException(NameOf(fkTable))
        End If

        Dim result As New List(Of ShemaTable)

        GetPKTables = result

        If dbInfo.ForeignKeys.Count = 0 Then Exit Function

        ' Mirrors GetFKTables by collecting the tables that fkTable's keys point at; the walk uses
        ' them to find a table's deepest parent.
        Dim names As List(Of String) = (
            From fk In dbInfo.ForeignKeys
            Where fk.PKTableName <> fk.FKTableName AndAlso String.Equals(fk.FKTableName, fkTable.Name, StringComparison.CurrentCultureIgnoreCase)
            Select fk.PKTableName).ToList

        If names Is Nothing Then Exit Function
        If names.Count = 0 Then Exit Function

        For Each tableName As String In names
            Dim itm = dbInfo.ShemaTables.Find(tableName)
            If Not itm Is Nothing AndAlso Not result.Contains(itm) Then
                result.Add(itm)
            End If
        Next

    End Function

#End Region

End Module
