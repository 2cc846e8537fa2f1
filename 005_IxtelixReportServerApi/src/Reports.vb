' Holds the Report rows of tblASReports, sorted by SortNbr unless a sort is given, and can be
' scoped to one report tree node through a ReportTreeKey filter. It keeps two orderings: SortNbr
' counts within each tree key, and BtnNr counts within each WindowId. When the collection is
' scoped to a tree, inserts stamp the tree key, the SystemReport flag and the next sort number.
' Move and SetCorrectlySort persist their renumbering with Save(False), while the button
' renumbering methods only change items in memory.
Imports System.Linq
Imports System.ComponentModel
Imports Ixtelix.ReportServer.Dal
Imports Ixtelix.Data
Imports Ixtelix.Data.Info

''' <summary>
''' Tabelle: tblASReports. Table keeping the report installed
''' </summary>
<DisplayName("Reporte")>
<Description("Tabelle: tblASReports. Table keeping the report installed")>
<GridEditable(False)>
<EntityClassMetadata(TableName:="tblASReports", DataTableName:="Reports", ConflictOption:=System.Data.ConflictOption.OverwriteChanges, FilteringOnServer:=False, DefaultSort:="SortNbr")>
Public Class Reports
    Inherits Table(Of Report, ReportServerManager)

    Friend Sub New(manager As ReportServerManager)
        MyBase.New(manager)
    End Sub

    Friend Sub New(manager As ReportServerManager, noLoadData As Boolean)
        MyBase.New(manager, noLoadData)
    End Sub

    Friend Sub New(manager As ReportServerManager, filterExpression As String, sort As String)
        MyBase.New(manager, Nothing, filterExpression, sort)
    End Sub

    Friend Sub New(manager As ReportServerManager, filterExpression As String)
        MyBase.New(manager, Nothing, filterExpression, "SortNbr")
    End Sub

    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of Report)), sort As [String], sourceList As Reports)
        MyBase.New(manager, getList, sort, sourceList)
    End Sub

    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of Report)), sourceList As Reports)
        MyBase.New(manager, getList, "SortNbr", sourceList)
    End Sub


    Friend Sub New(manager As ReportServerManager, reportTree As ReportTree)
        ' The filter compares ReportTreeKey with the tree's key as text, so this collection holds
        ' only that node's reports.
        MyBase.New(manager, Nothing, $"([ReportTreeKey] = '{reportTree.Key.ToString}')", "SortNbr")
        ' Storing the parent is what makes ReportTree non-null, and the insert hooks and sort
        ' methods do their tree-specific steps only when it is set.
        SetParentObj("ReportTree", reportTree)
    End Sub
    Friend ReadOnly Property ReportTree() As ReportTree
        Get
            Return GetParentObj(Of ReportTree)("ReportTree")
        End Get
    End Property

    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbNewLine &
              "Please use the ""Manager"" property from now on!")>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public ReadOnly Property ReportServerManager() As ReportServerManager
        Get
            Return Manager
        End Get
    End Property

    ''' <preliminary/>
    Public Function ItemByPk(key As Guid) As Report

        ' An empty collection returns Nothing without scanning, and Object.Equals compares the
        ' boxed Guids by value.
        Return If(Count <= 0, Nothing, Where(Function(itm) [Object].Equals(itm.Key, key)).FirstOrDefault())
    End Function


    Protected Overrides Sub InsertItemCore(index As Integer, item As Report)
        ' Stamping the tree key keeps an inserted item inside this collection's ReportTreeKey
        ' filter.
        If item IsNot Nothing AndAlso ReportTree IsNot Nothing Then
            item.ReportTreeKey = ReportTree.Key
        End If
        MyBase.InsertItemCore(index, item)
    End Sub

    ''' <preliminary/>
    Public Sub New(parent As ReportServerManager, filteredList As IEnumerable(Of Report), sort As String, originalList As DataTableObject(Of Report))
        MyBase.New(parent, filteredList, sort, originalList)
    End Sub
    Protected Overrides Sub InsertItem(index As Integer, item As Report)
        If item IsNot Nothing AndAlso ReportTree IsNot Nothing Then
            ' A node with UserReadOnly security marks its new reports as system reports, and any
            ' other security value clears the flag.
            If (ReportTree.NodeSecurity = ReportTreeNodeSecurity.UserReadOnly) Then
                item.SystemReport = True
            Else
                item.SystemReport = False
            End If
        End If
        MyBase.InsertItem(index, item)
        ' The number is taken after the base insert from the tree's Reports, so if that node holds
        ' SortNbr 1 to 4, the new report gets 5.
        If ReportTree IsNot Nothing Then item.SortNbr = GetNextSortNbr()
    End Sub

    Friend Sub Move(sourceItem As Report, targetItem As Report)
        ' Moves only work between reports of the same tree key, and anything else is ignored.
        If Count = 0 OrElse sourceItem.ReportTreeKey <> targetItem.ReportTreeKey Then Exit Sub
        Dim ItemsList As List(Of Report) = (From itm In Me Where itm.ReportTreeKey = targetItem.ReportTreeKey).ToList()
        If ItemsList.Count = 0 Then
            sourceItem.SortNbr = 1
            Exit Sub
        End If

        Dim targetSortNbr As Integer = targetItem.SortNbr
        ' A source with SortNbr 0 has no position yet and is inserted at the target's place. With
        ' items 1,2,3 and target 2, items 2 and 3 become 3 and 4 and the source takes 2. If
        ' nothing sits at or after the target, the source is appended at max+1.
        If sourceItem.SortNbr = 0 Then
            Dim newItems As List(Of Report) = (From itm In ItemsList
                        Where itm.SortNbr >= targetItem.SortNbr
                        Order By itm.SortNbr).ToList()
            If newItems.Count > 0 Then
                For Each item As Report In newItems
                    item.SortNbr += 1
                Next
                sourceItem.SortNbr = targetSortNbr
            Else
                Dim maxSort = ItemsList.Max(Function(itm) itm.SortNbr)
                sourceItem.SortNbr = maxSort + 1
            End If
        ElseIf sourceItem.SortNbr > targetItem.SortNbr Then
            ' Moving up from 5 to target 2 shifts items 3 and 4 to 4 and 5, and the source becomes
            ' 3, which places it just after the target. With no items in between, nothing changes.
            Dim newItems As List(Of Report) = (From itm In ItemsList
                    Where itm.SortNbr > 0 AndAlso
                    (itm.SortNbr > targetItem.SortNbr And
                    itm.SortNbr < sourceItem.SortNbr)
                    Order By itm.SortNbr).ToList()
            If newItems.Count > 0 Then
                For Each item As Report In newItems
                    item.SortNbr += 1
                Next
                sourceItem.SortNbr = targetSortNbr + 1
            End If
        Else
            ' Moving down from 2 to target 4 shifts items 3 and 4 to 2 and 3, and the source takes
            ' 4. Equal SortNbr values select no items and leave everything as it was.
            Dim newItems As List(Of Report) = (From itm In ItemsList
                    Where itm.SortNbr > 0 AndAlso
                    (itm.SortNbr > sourceItem.SortNbr And
                    itm.SortNbr <= targetItem.SortNbr)
                    Order By itm.SortNbr).ToList()
            If newItems.Count > 0 Then
                For Each item As Report In newItems
                    item.SortNbr -= 1
                Next
                sourceItem.SortNbr = targetSortNbr
            End If
        End If
        ' Only the sorted branches reach this save; the early exits above return before it.
        Save(False)
    End Sub

    Private Function GetNextSortNbr() As Integer
        ' Returns 0 when there is no tree scope, 1 for an empty node, and otherwise the highest
        ' SortNbr plus one.
        If ReportTree Is Nothing Then Return 0
        If ReportTree.Reports.Count = 0 Then Return 1
        Return ReportTree.Reports.Max(Function(itm) itm.SortNbr) + 1
    End Function

    Friend Sub ValidateSortNbr()
        'Invalid Sort -> needs correction
        If ReportTree Is Nothing OrElse ReportTree.Reports.Count = 0 Then Return
        ' The order counts as valid only if every number is positive and the maximum equals the
        ' count. For example, 1,2,4 gives a maximum of 4 against a count of 3, so it is
        ' renumbered, while 1,3,3 passes this check.
        If ReportTree.Reports.Where(Function(itm) itm.SortNbr <= 0).Count() > 0 OrElse
                ReportTree.Reports.Max(Function(itm) itm.SortNbr) <> ReportTree.Reports.Count Then
            ReportTree.Reports.SetCorrectlySort()
        End If
    End Sub

    Friend Sub SetCorrectlySort()
        If Count = 0 Then
            Return
        End If
        ' Ties on SortNbr are broken by DisplayName, so items with duplicate or zero numbers get a
        ' stable order before they are renumbered.
        Dim sortList As List(Of Report) = (From itm In Me
                                           Order By itm.ReportTreeKey, itm.SortNbr, itm.DisplayName).ToList()
        Dim newTreeKey As Guid = Guid.Empty
        Dim newSortNbr As Integer = 1
        For Each itm In sortList
            ' The counter restarts at 1 for each tree key. For example, key A with 3,7 and key B
            ' with 0 become A 1,2 and B 1.
            If newTreeKey <> itm.ReportTreeKey Then
                newTreeKey = itm.ReportTreeKey
                newSortNbr = 1
            End If
            itm.SortNbr = newSortNbr
            newSortNbr += 1
        Next
        Save(False)
    End Sub


    ''' <preliminary/>
    Friend Function Find(repCode As String) As Report
        If String.IsNullOrWhiteSpace(repCode) OrElse Count = 0 Then
            Return Nothing
        End If

        ' The match ignores case under the current culture, and the first matching report wins.
        Return Where(Function(itm) String.Equals(itm.RepCode, repCode, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault()
    End Function

    ''' <preliminary/>
    Public Function FindbyPath(ReportPath As String) As Report
        If String.IsNullOrWhiteSpace(ReportPath) OrElse Count = 0 Then Return Nothing
        Return Where(Function(itm) String.Equals(itm.ReportPath, ReportPath, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault

    End Function

    Friend Function RepCodeExists(repCode As String) As Boolean
        If String.IsNullOrWhiteSpace(repCode) OrElse Count = 0 Then
            Return False
        End If
        ' Returns True only when more than one item carries the code, so one occurrence by itself
        ' does not count as existing.
        Return Where(Function(itm) String.Equals(itm.RepCode, repCode, StringComparison.CurrentCultureIgnoreCase)).Count > 1
    End Function


    Public Function BtnNrExists(rpt As Report) As Boolean
        If rpt Is Nothing Then
            Throw New ArgumentNullException(NameOf(rpt))
        End If
        ' Exactly one report with this WindowId and BtnNr means the number is free. Zero matches
        ' or two or more matches return True.
        If Where(Function(itm) itm.WindowId = rpt.WindowId AndAlso itm.BtnNr = rpt.BtnNr).Count() = 1 Then
            Return False
        Else
            Return True
        End If
    End Function
    Friend Function GetNextBtnNr(rpt As Report) As Integer
        If rpt Is Nothing Then
            Throw New ArgumentNullException(NameOf(rpt))
        End If

        ' The result is the number of reports sharing the WindowId. For example, a window with 3
        ' reports returns 3.
        Return Where(Function(itm) itm.WindowId = rpt.WindowId).Count()
    End Function
    ''' <summary>
    ''' While a renumbering runs, this flag makes nested calls to RefreshBtnNumbers return at once.
    ''' </summary>
    Dim _refreshBtnNrInProgress As Boolean = False
    Friend Sub RefreshBtnNumbers(rpt As Report, newBtnNr As Integer, oldBtnNr As Integer)
        If rpt Is Nothing Then
            Throw New ArgumentNullException(NameOf(rpt))
        End If

        If _refreshBtnNrInProgress Then
            Return
        End If

        _refreshBtnNrInProgress = True
        ' The snapshot is ordered by BtnNr and restricted to the report's window, and the shift
        ' and renumbering steps below work on it.
        Dim uebRep As List(Of Report) = (From itm In Me Where itm.WindowId = rpt.WindowId Order By itm.BtnNr _
                    ).ToList()

        ' A target past the end, or at the end with no other report on that number, renumbers
        ' the whole window from 1 to n instead of shifting.
        If newBtnNr > uebRep.Count OrElse (newBtnNr = uebRep.Count AndAlso Not BtnNrExists(rpt)) Then
            NewCountForBtnNr(rpt.WindowId)
        Else
            ' Moving from 2 to 4 lowers items 3 and 4 to 2 and 3, which closes the gap left at the
            ' old number. The moved report itself is left untouched.
            If newBtnNr > oldBtnNr Then 'Push down              
                Dim itemsToPutDown = From itm In uebRep
                                     Where itm.BtnNr > oldBtnNr _
                                     And itm.BtnNr <= newBtnNr _
                                     And itm.Key <> rpt.Key
                For Each item As Report In itemsToPutDown
                    item.BtnNr -= 1
                Next
            Else
                ' Moving from 4 to 2 raises items 2 and 3 to 3 and 4, which frees number 2 for the
                ' moved report.
                Dim itemsToPutUp = From itm In uebRep
                                   Where itm.BtnNr < oldBtnNr _
                                   And itm.BtnNr >= newBtnNr _
                                   And itm.Key <> rpt.Key

                For Each item As Report In itemsToPutUp
                    item.BtnNr += 1
                Next
            End If
        End If
        ' Clearing the flag lets later calls renumber again.
        _refreshBtnNrInProgress = False
    End Sub

    ''' <summary>
    ''' Mostly used when an element is changed in currently edited grid bypassing the Rrefresh process. Since the program is saving 
    ''' all changes it can save incorrect button numbering that the database can refuse. This code makes sure the button numbers 
    ''' are counting from 1 to n.
    ''' </summary>
    Friend Sub NewCountForBtnNr(oldWindowId As String)
        ' Items are renumbered 1 to n in their current BtnNr order. For example, 2,5,5 becomes
        ' 1,2,3.
        Dim uebRep As List(Of Report) = (From itm In Me Where itm.WindowId = oldWindowId Order By itm.BtnNr _
               ).ToList()
        Dim index = 0
        For Each item As Report In uebRep
            index += 1
            item.BtnNr = index
        Next
    End Sub

End Class
