' Provides the code-behind for a WPF tree of report groups (ReportTree) and reports (Report) taken
' from a ReportServerManager DataContext. It handles context-menu commands (create, rename,
' copy/paste, delete, export/import, favorites), opening reports, incremental search and
' drag-and-drop moves. Most changes follow the same order: persist through Save(False), re-sort or
' refresh the manager's collections, rebuild the TreeView and then reselect the affected node
' through its generated TreeViewItem container. IsInEditMode is the shared switch between inline
' renaming and dragging. Entering edit mode disables drop targets, and leaving it saves the
' selected node.
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Forms.Integration
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Ixtelix.Windows.Tools
Imports Ixtelix.ReportServer.Api


''' <summary>
''' Interaction logic for ReportTreesControl.xaml
''' </summary>
Partial Public Class ReportTreesControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The theme is applied before InitializeComponent so the XAML resolves its styles against it.
    ''' The designer gets the default template because no manager exists at design time.
    ''' </summary>
    Public Sub New()
        If DesignerProperties.GetIsInDesignMode(Me) Then
            ThemeSelector.ApplyTheme(Me, TemplateName.WindowsDefault)
        Else
            ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        End If
        InitializeComponent()
    End Sub


#Region "Public properties"

    ''' <summary>
    ''' This is a local bindable flag that only raises PropertyChanged. The copy/paste commands
    ''' below use ReportServerManager.CopyClicked instead.
    ''' </summary>
    Private _copyClicked As Boolean
    Public Property CopyClicked() As Boolean
        Get
            Return _copyClicked
        End Get
        Set(ByVal value As Boolean)
            If _copyClicked <> value Then
                _copyClicked = value
                OnPropertyChanged(NameOf(CopyClicked))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Setting this raises PropertyChanged, and OnPropertyChanged then saves the selection on exit
    ''' and toggles AllowDrop on tvMain and sv.
    ''' </summary>
    Private _isInEditMode As Boolean = False
    Public Property IsInEditMode() As Boolean
        Get
            Return _isInEditMode
        End Get
        Set(ByVal value As Boolean)
            If _isInEditMode <> value Then
                _isInEditMode = value
                OnPropertyChanged(NameOf(IsInEditMode))
            End If
        End Set
    End Property
#End Region

#Region "Private properties"
    ''' <summary>
    ''' Holds the editor text captured when the inline rename box appears, so Escape can restore it.
    ''' </summary>
    Private oldText As String
    ''' <summary>
    ''' Returns Nothing when the DataContext is unset or of another type, so callers that may run
    ''' before binding check it for Nothing.
    ''' </summary>
    Private ReadOnly Property ReportServerManager() As ReportServerManager
        Get
            Return TryCast(DataContext, ReportServerManager)
        End Get
    End Property
    ''' <summary>
    ''' A deep copy made at Copy time, so later edits to the original do not reach the pasted
    ''' report.
    ''' </summary>
    Private _copiedReport As Report

    ''' <summary>
    ''' The original report's file path, kept apart because the copy's ReportPath may be changed in
    ''' the naming dialog before the file is copied.
    ''' </summary>
    Private _copiedReportSourcePath As String

    ''' <summary>
    ''' Returns Nothing when the selected item is a Report rather than a group.
    ''' </summary>
    Private ReadOnly Property SelectedGroup As ReportTree
        Get
            If tvMain.SelectedItem Is Nothing Then
                Return Nothing
            End If
            Return TryCast(tvMain.SelectedItem, ReportTree)
        End Get
    End Property

    Private ReadOnly Property SelectedReport As Report
        Get
            If tvMain.SelectedItem Is Nothing Then
                Return Nothing
            End If
            Return TryCast(tvMain.SelectedItem, Report)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the two properties above, CType throws if the selected item does not implement
    ''' IReportTreeNode.
    ''' </summary>
    Private ReadOnly Property SelectedNode As IReportTreeNode
        Get
            If tvMain.SelectedItem Is Nothing Then
                Return Nothing
            Else
                Return CType(tvMain.SelectedItem, IReportTreeNode)
            End If
        End Get
    End Property

    ''' <summary>
    ''' A CLR wrapper over IsFavoriteTreeProperty. Changing the value raises the
    ''' IsFavoriteTreeChanged routed event.
    ''' </summary>
    Public Property IsFavoriteTree As Boolean
        Get
            Return GetValue(IsFavoriteTreeProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsFavoriteTreeProperty, value)
        End Set
    End Property

#End Region

#Region "Private methods"
    ''' <summary>
    ''' A favorites tree refreshes its items on each load so it shows the current favorite set. The
    ''' search index is reset so Find starts over, and the search box takes focus.
    ''' </summary>
    Private Sub ReportTreesControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Me.IsFavoriteTree Then tvMain.Items.Refresh()
        ReportServerManager?.ResetSearchSelIdx()
        tbxSearch.Focus()
    End Sub

    ''' <summary>
    ''' Opens a modeless definition window for the given report. When that window closes, the tree
    ''' is rebuilt so edits made in it become visible.
    ''' </summary>
    Private Sub OpenDefinition(ByVal report As Report)


        If report Is Nothing Then
            Throw New ArgumentNullException(NameOf(report))
        End If
        ReportExtensions.CloseWindows(True)
        Dim win = New ReportDefinitionWindow
        ' Needed so a WPF window opened modelessly from a Windows Forms host receives keyboard
        ' input correctly.
        ElementHost.EnableModelessKeyboardInterop(win)
        win.DataContext = report
        win.Show()
        ' The handler is attached after Show and calls RefreshViews, which restores the selection
        ' on the node that was selected at close time.
        AddHandler win.Closed, Sub(sndr As Object, args As EventArgs)
                                   RefreshViews()
                               End Sub
    End Sub
#End Region
#Region "Menu"

    ''' <summary>
    ''' The three "new" commands share CreateNewRpt. An external call is created without a file
    ''' (NoReport) and flagged IsExternalCall.
    ''' </summary>
    Private Sub MnuGrpNewExternalCall_Click(sender As Object, e As RoutedEventArgs)
        CreateNewRpt(False, True)
    End Sub
    Private Sub MnuGrpNewReport_Click(sender As Object, e As RoutedEventArgs)
        CreateNewRpt(True)
    End Sub
    Private Sub MnuGrpNewRptWithoutFile_Click(sender As Object, e As RoutedEventArgs)
        CreateNewRpt(False)
    End Sub

    ''' <summary>
    ''' Adds a child folder to the selected group, persists it, rebuilds and re-sorts the tree,
    ''' selects the new folder and enters edit mode so the user can type its name at once.
    ''' </summary>
    Private Sub MnuGrpNewGroup_Click(sender As Object, e As RoutedEventArgs)
        If SelectedGroup Is Nothing Then
            Exit Sub
        End If
        Dim targetGroup = SelectedGroup
        Dim newGroup = targetGroup.ReportTrees.AddNew()
        newGroup.DisplayName = "New Folder"
        newGroup.Save(False)
        RefreshViews()
        ' Sorting runs after RefreshViews so the node found next sits in the final order.
        ReportServerManager.ReportTrees.SetCorrectlySort(False)
        SelectItem(targetGroup.FindNode(newGroup))
        IsInEditMode = True
    End Sub

    ''' <summary>
    ''' Only empty groups may be deleted. A group holding any child node is refused with a message
    ''' before confirmation is asked.
    ''' </summary>
    Private Sub MnuGrpDeleteGroup_Click(sender As Object, e As RoutedEventArgs)
        If SelectedGroup Is Nothing Then Exit Sub
        If SelectedGroup.Nodes.Count > 0 Then
            MessageBox.Show(RptSrvUIStrings.MsgTxtCannotDeleteNotEmptyGroup, RptSrvUIStrings.MsgTitleDeleteGroup, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If MessageBox.Show(String.Format(RptSrvUIStrings.MsgQstnDeleteGroupPermanently, SelectedGroup.DisplayName), RptSrvUIStrings.MsgTitleDeleteGroup, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then
            Exit Sub
        End If

        ReportExtensions.CloseWindows(False)

        Dim group = SelectedGroup
        ' Delete marks the group, and Save(False) writes the change; the tree is then re-sorted
        ' and rebuilt.
        group.Delete()
        group.Save(False)
        ReportServerManager.ReportTrees.SetCorrectlySort(False)
        RefreshViews()
    End Sub

    Private Sub MnuGrpRename_Click(sender As Object, e As RoutedEventArgs)
        IsInEditMode = True
    End Sub

    ''' <summary>
    ''' Pastes the report stored by MnuRptCopy_Click into the selected group. Each path through the
    ''' method ends in ResetCopy, so a paste uses the copy once.
    ''' </summary>
    Private Sub MnuGrpPaste_click(sender As Object, e As RoutedEventArgs)
        If SelectedGroup Is Nothing Then
            Exit Sub
        End If
        If ReportServerManager.CopyClicked = True Then
            ' When the source file is gone, the user chooses whether to add the copy anyway; a No
            ' clears the pending copy.
            If CheckSourceFileExistence() = False Then
                ResetCopy()
                Exit Sub
            End If
            ' Must run before the naming dialog because it can clear SystemReport on the copy and
            ' create the User folder the new path may point into.
            CheckFolder()
            Dim win = New ReportCopyInputNameWindow With {.DataContext = _copiedReport}
            win.ShowDialog()

            If Not win.DialogResult Then
                ResetCopy()
                Exit Sub
            End If

            ' The file is copied only when it still exists, so a copy the user accepted without a
            ' source file is added as a tree entry alone.
            If File.Exists(_copiedReportSourcePath) Then
                FileCopy(_copiedReportSourcePath, _copiedReport.ReportPath)
            End If
            AddRptToTree(SelectedGroup)
        End If
        ResetCopy()

    End Sub

    ''' <summary>
    ''' Export and import act on the selected group after closing open report windows.
    ''' </summary>
    Private Sub MnuGrpExport_Click(sender As Object, e As RoutedEventArgs)
        If SelectedGroup Is Nothing Then
            Exit Sub
        End If
        ReportExtensions.CloseWindows(False)
        Dim export As ExportData = New ExportData(ReportServerManager)
        export.Export(SelectedGroup)
    End Sub

    ''' <summary>
    ''' The tree is reloaded from the data source only when the import reports success.
    ''' </summary>
    Private Sub MnuGrpImport_Click(sender As Object, e As RoutedEventArgs)
        If SelectedGroup Is Nothing Then Exit Sub
        ReportExtensions.CloseWindows(False)
        Dim import As ImportData = New ImportData(ReportServerManager)
        Dim impWasOk = import.Import(SelectedGroup)

        If impWasOk = True Then
            RefreshTree()
        End If

    End Sub

    ''' <summary>
    ''' SetBusyState is called before the favorites call, which can take time.
    ''' </summary>
    Private Sub MnuGrpFavAdd_Click(sender As Object, e As RoutedEventArgs)
        If Me.SelectedGroup Is Nothing Then Exit Sub
        UIServices.SetBusyState()
        Me.SelectedGroup.AddToFavorites()
    End Sub

    Private Sub MnuGrpFavRemove_Click(sender As Object, e As RoutedEventArgs)
        If Me.SelectedGroup Is Nothing Then Exit Sub
        UIServices.SetBusyState()
        Me.SelectedGroup.RemoveFromFavorites()
    End Sub

    Private Sub MnuRptOpen_Click(sender As Object, e As RoutedEventArgs)
        OpenReport()
    End Sub

    Private Sub MnuRptDefinition_Click(sender As Object, e As RoutedEventArgs)
        If SelectedReport Is Nothing Then
            Exit Sub
        End If
        OpenDefinition(SelectedReport)
    End Sub

    ''' <summary>
    ''' Copy only records state; nothing is written until a paste into a group.
    ''' </summary>
    Private Sub MnuRptCopy_Click(sender As Object, e As RoutedEventArgs)
        If SelectedReport Is Nothing Then Exit Sub
        _copiedReport = SelectedReport.DeepCopy()
        _copiedReportSourcePath = SelectedReport.ReportPath

        ReportServerManager.CopyClicked = True

    End Sub

    Private Sub MnuRptRename_Click(sender As Object, e As RoutedEventArgs)
        IsInEditMode = True
    End Sub

    Private Sub MnuRptDeleteRpt_Click(sender As Object, e As RoutedEventArgs)
        If SelectedReport Is Nothing Then Exit Sub
        ' Read before deletion because the button-change notification below depends on the
        ' report's state before deletion.
        Dim hadWinDefinition = SelectedReport.HasWindowDefinition
        Dim response = MessageBox.Show(String.Format(RptSrvUIStrings.MsgQstnDeleteReportDefinitionPermanently, SelectedReport.DisplayName), RptSrvUIStrings.MsgTitleDeleteReport, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
        If response <> MessageBoxResult.Yes Then
            Exit Sub
        End If

        ReportExtensions.CloseWindows(False)
        Dim report = SelectedReport
        report.Delete()
        ' Asks whether to delete the report's file too. The file is removed only on Yes, and the
        ' deletion is saved either way.
        Dim resp = DoesReportExists(report)
        If resp = MessageBoxResult.Yes Then
            File.Delete(report.ReportPath)
        End If
        report.Save(False)

        ReportServerManager.ReportTrees.SetCorrectlySort(False)
        ReportServerManager.ResetRptCollections()
        ' The manager is told about button changes only if the deleted report had a window
        ' definition.
        If hadWinDefinition Then ReportServerManager.OnRptButtonsChanged()
        RefreshViews()
    End Sub

    ''' <summary>
    ''' Asks about deleting the file when it exists. When it does not, the function ends without
    ''' Return and yields MessageBoxResult.None, which callers treat as "do not delete".
    ''' </summary>
    Public Function DoesReportExists(ByVal currRep As Report) As MessageBoxResult
        If File.Exists(currRep.ReportPath) Then
            Return MessageBox.Show(String.Format(RptSrvUIStrings.MsgQstnDeleteThisFileAlso, currRep.ReportFileName), RptSrvUIStrings.MsgTitleInformation, MessageBoxButton.YesNo, MessageBoxImage.Question)
        End If
    End Function

    Private Sub MnuRptExport_Click(sender As Object, e As RoutedEventArgs)
        If SelectedReport Is Nothing Then Exit Sub
        ReportExtensions.CloseWindows(False)
        Dim export As ExportData = New ExportData(ReportServerManager)
        export.Export(SelectedReport, Nothing)
    End Sub

    Private Sub MnuRptImport_Click(sender As Object, e As RoutedEventArgs)
        If SelectedReport Is Nothing Then Exit Sub
        ReportExtensions.CloseWindows(False)
        Dim import As ImportData = New ImportData(ReportServerManager)
        Dim impWasOk = import.Import(SelectedReport)

        If impWasOk = True Then
            RefreshTree()
        End If

    End Sub

    ''' <summary>
    ''' The properties window is modeless and bound directly to the selected report.
    ''' </summary>
    Private Sub MnuRptProperties_Click(sender As Object, e As RoutedEventArgs)
        If Me.SelectedReport Is Nothing Then Exit Sub
        Dim win = New ReportPropertiesWindow With {.DataContext = SelectedReport}
        win.Show()
    End Sub

    ''' <summary>
    ''' Toggles favorite membership from the report's current IsFavorite state.
    ''' </summary>
    Private Sub MnuRptFav_Click(sender As Object, e As RoutedEventArgs)
        If Me.SelectedReport Is Nothing Then Exit Sub
        If Me.SelectedReport.IsFavorite Then
            Me.SelectedReport.RemoveFromFavorite()
        Else
            Me.SelectedReport.AddToFavorite()
        End If
    End Sub

#End Region

#Region "CreateNewRpt"

    ''' <summary>
    ''' Clears the stored copy and the manager's copy flag, so a later paste does nothing until the
    ''' next Copy.
    ''' </summary>
    Private Sub ResetCopy()
        _copiedReport = Nothing
        _copiedReportSourcePath = Nothing
        ReportServerManager.CopyClicked = False
    End Sub

    ''' <summary>
    ''' For a user-editable target group, the copy is marked non-system and the User subfolder under
    ''' the manager's ReportPath is created if it is missing.
    ''' </summary>
    Private Sub CheckFolder()
        If SelectedGroup.NodeSecurity = ReportTreeNodeSecurity.UserEditable Then
            Me._copiedReport.SystemReport = False
            Dim reportPath = Path.Combine(ReportServerManager.ReportPath, "User")
            If Directory.Exists(reportPath) = False Then Directory.CreateDirectory(reportPath)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the source file exists or when the user agrees to add the copy without it.
    ''' It returns False only on an explicit No.
    ''' </summary>
    Private Function CheckSourceFileExistence() As Boolean
        If Not File.Exists(_copiedReportSourcePath) Then

            Dim response = MessageBox.Show(RptSrvUIStrings.MsgQstnReportFileNotFoundStillAddCopy, RptSrvUIStrings.MsgTitleInformation, MessageBoxButton.YesNo, MessageBoxImage.Question)
            If response = MessageBoxResult.No Then
                Return False
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Adds the pasted copy to a non-root group, re-sorts and saves that group's reports and resets
    ''' the manager's report collections. It then rebuilds the tree and selects the new node by key.
    ''' </summary>
    Private Sub AddRptToTree(targetGroup As ReportTree)
        If targetGroup Is Nothing Then
            Exit Sub
        End If

        If targetGroup.IsRoot = True Then
            Exit Sub
        End If
        ' The key is captured up front because the tree is rebuilt before the node is looked up.
        Dim GUid As Guid = _copiedReport.Key
        targetGroup.Reports.Add(Me._copiedReport)
        targetGroup.Reports.SetCorrectlySort()
        targetGroup.Reports.Save(False)
        ReportServerManager.ResetRptCollections()
        RefreshViews()
        SelectItem(targetGroup.FindNode(GUid))
    End Sub

    ''' <summary>
    ''' Creates a report in the selected group. withFile=False sets NoReport, so opening it later
    ''' raises RptClicked instead of starting a file. The new node is selected and its definition
    ''' window opened for editing.
    ''' </summary>
    Private Sub CreateNewRpt(withFile As Boolean, Optional ByVal IsExternalCall As Boolean = False)
        If SelectedGroup Is Nothing Then
            Exit Sub
        End If
        Dim targetGroup = SelectedGroup
        Dim newRep = SelectedGroup.Reports.AddNew()
        If Not withFile Then
            newRep.NoReport = True
        End If
        newRep.IsExternalCall = IsExternalCall
        UpdateTreeView()
        SelectItem(targetGroup.FindNode(newRep))
        OpenDefinition(newRep)
    End Sub
#End Region

    ''' <summary>
    ''' Finds a report by its code in the manager, selects its tree node and opens it as a user
    ''' click would. An unknown code shows a message and stops.
    ''' </summary>
    Public Sub OpenReport(repCode As String)

        If Me.ReportServerManager Is Nothing Then Exit Sub
        Dim report = Me.ReportServerManager.Reports.Find(repCode)
        If report Is Nothing Then
            MessageBox.Show(String.Format(RptSrvUIStrings.MsgRepWithCodeNotFound, repCode), UIHelper.GetWindowTitle(Me), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        SelectItem(Me.ReportServerManager.FindNodeInTree(report))
        OpenReport()

    End Sub

    ''' <summary>
    ''' Chooses how the selected report opens: external calls and report files go to the parameter
    ''' window, and NoReport entries raise RptClicked with their RepCode. Other entries are
    ''' shell-opened by path after an existence check. Any exception is shown in a message box.
    ''' </summary>
    Private Sub OpenReport()
        If SelectedReport Is Nothing Then Exit Sub
        Try
            If SelectedReport.IsExternalCall OrElse SelectedReport.IsReportFile Then
                ReportExtensions.OpenParameterWindow(SelectedReport)
            Else
                ReportExtensions.CloseParameterWindow(SelectedReport)
                ' NoReport entries have no file, so the host handles them through the RptClicked
                ' event.
                If SelectedReport.NoReport Then
                    OnRptClicked(SelectedReport.RepCode)
                Else
                    ' An empty or missing path is reported to the user instead of being passed to
                    ' Process.Start.
                    If String.IsNullOrWhiteSpace(SelectedReport.ReportPath) OrElse Not File.Exists(SelectedReport.ReportPath) Then
                        MessageBox.Show(String.Format(RptSrvUIStrings.MsgErrFileNotFound, SelectedReport.ReportPath), UIHelper.GetWindowTitle(Me), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    End If
                    Process.Start(SelectedReport.ReportPath)
                End If
            End If

        Catch ex As Exception

            MessageBox.Show(String.Format("OpenReport - Error: {0}", ex.Message))

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the tree from refreshed collections while keeping the user's place. The current
    ''' node is remembered, the old container is deselected, collections and nodes are refreshed,
    ''' and the same node is found in the new tree and selected.
    ''' </summary>
    Friend Sub RefreshViews()
        UIServices.SetBusyState()
        Dim currentNode = SelectedNode

        ' Deselecting first keeps the old container's selection from persisting after
        ' Items.Refresh regenerates the containers.
        UnselectSelectedItem()

        If ReportServerManager IsNot Nothing Then
            ReportServerManager.Reports.Refresh()
            ReportServerManager.ReportTrees.Refresh()
            ReportServerManager.ResetNodes()
        End If
        UpdateTreeView()
        If currentNode IsNot Nothing Then
            ' The node is looked up again because the refresh may have replaced the node objects.
            SelectItem(ReportServerManager.FindNodeInTree(currentNode))
        End If
    End Sub

    ''' <summary>
    ''' Unlike RefreshViews, this reloads all data in the manager and does not restore the
    ''' selection.
    ''' </summary>
    Friend Sub RefreshTree()
        UIServices.SetBusyState()
        If ReportServerManager IsNot Nothing Then
            ReportServerManager.ReloadAllData()
        End If
        UpdateTreeView()
    End Sub

    ''' <summary>
    ''' UpdateLayout forces the TreeViewItem containers to be generated now, so a SelectItem call
    ''' straight after a refresh can find them.
    ''' </summary>
    Private Sub UpdateTreeView()
        tvMain.Items.Refresh()
        tvMain.UpdateLayout()
    End Sub

    Private Sub UnselectSelectedItem()
        If tvMain.SelectedItem Is Nothing Then
            Exit Sub
        End If
        Dim tvi = FindTreeViewSelectedItemContainer(tvMain, tvMain.SelectedItem)
        If tvi Is Nothing Then
            Exit Sub
        End If
        tvi.IsSelected = False
    End Sub

    ''' <summary>
    ''' Returns True only when a realized container for the item is found and selected. The search
    ''' buttons rely on False to try the next hit.
    ''' </summary>
    Private Function SelectItem(selection As Object, Optional setFocus As Boolean = False) As Boolean
        If selection Is Nothing Then
            Return False
        End If
        Dim tvi = FindTreeViewSelectedItemContainer(tvMain, selection)
        If tvi IsNot Nothing Then
            tvi.IsSelected = True
            If setFocus Then
                tvi.Focus()
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' ContainerFromItem only sees one level, so the search recurses into each child container. A
    ''' branch whose containers are not generated yields Nothing and is not searched.
    ''' </summary>
    Private Shared Function FindTreeViewSelectedItemContainer(root As ItemsControl, selection As Object) As TreeViewItem
        If root Is Nothing Then
            Return Nothing
        End If
        Dim target = TryCast(root.ItemContainerGenerator.ContainerFromItem(selection), TreeViewItem)
        If target Is Nothing Then
            For Each container In root.Items
                target = FindTreeViewSelectedItemContainer(TryCast(root.ItemContainerGenerator.ContainerFromItem(container), TreeViewItem), selection)
                If target IsNot Nothing Then
                    Exit For
                End If
            Next
        End If

        ' Once found, the container of a report's parent group at this level is expanded with its
        ' whole subtree so the selection is visible.
        If target IsNot Nothing Then
            Dim rep = TryCast(selection, Report)
            Dim ti = TryCast(root.ItemContainerGenerator.ContainerFromItem(rep?.ReportTree), TreeViewItem)
            ti?.ExpandSubtree()
        End If
        Return target
    End Function

#Region "Focus Handling"
    ''' <summary>
    ''' When the inline rename box becomes visible, it takes focus, selects its whole text and
    ''' stores that text for Escape.
    ''' </summary>
    Private Sub TxtGroupEdit_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Dim txtGroupEdit = CType(sender, TextBox)
        If txtGroupEdit.IsVisible Then
            txtGroupEdit.Focus()
            txtGroupEdit.SelectAll()
            oldText = txtGroupEdit.Text
        End If
    End Sub

    ''' <summary>
    ''' Enter and Escape both end edit mode, which saves the node. Escape restores the old text
    ''' first, so the save writes the unchanged name.
    ''' </summary>
    Private Sub TxtGroupEdit_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Then
            IsInEditMode = False
        ElseIf e.Key = Key.Escape Then
            CType(sender, TextBox).Text = oldText
            IsInEditMode = False
        End If
    End Sub

    ''' <summary>
    ''' Losing focus or changing the selection also commits the edit.
    ''' </summary>
    Private Sub TxtGroupEdit_LostFocus(sender As Object, e As RoutedEventArgs)
        IsInEditMode = False
    End Sub

    Private Sub tvMain_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        IsInEditMode = False
    End Sub

    ''' <summary>
    ''' F2 starts inline renaming of the selected node.
    ''' </summary>
    Private Sub tvMain_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.F2 Then
            IsInEditMode = True
        End If
    End Sub
#End Region

#Region "Helper functions"

    ''' <summary>
    ''' A depth-first search of the visual tree that returns the first descendant of the requested
    ''' type, or Nothing.
    ''' </summary>
    Public Shared Function FindVisualChild(Of childItem As DependencyObject) _
                            (ByVal obj As DependencyObject) As childItem
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1

            ' Get a child at a specific index.
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)

            ' If the child is valid and of type.
            If child IsNot Nothing AndAlso TypeOf child Is childItem Then
                Return child
            End If

            Dim childOfChild As childItem = FindVisualChild(Of childItem)(child)
            If (childOfChild IsNot Nothing) Then
                Return childOfChild
            End If

        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks visual parents from the hit element up to the TreeViewItem that contains it, or
    ''' Nothing.
    ''' </summary>
    Public Shared Function FindTreeItem(ByVal source As DependencyObject) As TreeViewItem
        While (source IsNot Nothing AndAlso TypeOf source IsNot TreeViewItem)
            source = VisualTreeHelper.GetParent(source)
        End While
        Return TryCast(source, TreeViewItem)
    End Function

    ''' <summary>
    ''' Selecting the item under the right click first makes the context menu act on the clicked
    ''' node instead of the previous selection.
    ''' </summary>
    Private Sub OnPreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim treeViewItem = FindTreeItem(TryCast(e.OriginalSource, DependencyObject))

        If treeViewItem Is Nothing Then Return
        treeViewItem.IsSelected = True
        e.Handled = True
    End Sub
#End Region

#Region "Mouse Handling"
    ''' <summary>
    ''' A single left-button release on a report row opens the report. Clicks on groups fall
    ''' through.
    ''' </summary>
    Private Sub StackPanel_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton <> MouseButton.Left Then Exit Sub
        If SelectedReport Is Nothing Then Exit Sub
        OpenReport()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Dropping is disabled while a context menu is open. When the menu closes, dropping is
    ''' re-enabled only if a rename is not in progress.
    ''' </summary>
    Private Sub ContextMenu_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If CBool(e.NewValue) Then
            tvMain.AllowDrop = False
            sv.AllowDrop = False
        Else
            If IsInEditMode = False Then
                tvMain.AllowDrop = True
                sv.AllowDrop = True
            End If
        End If
    End Sub
#End Region

#Region "Drag N Drop Handling"
    ''' <summary>
    ''' Drag state: the press position is the threshold origin, and _target is set by the Drop
    ''' handler and read after DoDragDrop returns.
    ''' </summary>
    Private _lastMouseDown As Point
    Private draggedItem As TreeViewItem
    Private _target As TreeViewItem
    Private lastDragOverItem As TreeViewItem

    ''' <summary>
    ''' The press position is recorded only for left presses while drops are allowed; otherwise it
    ''' is reset to the zero point.
    ''' </summary>
    Private Sub TreeView_MouseDown(sender As Object, e As MouseButtonEventArgs)

        If tvMain.AllowDrop AndAlso e.ChangedButton = MouseButton.Left Then
            _lastMouseDown = e.GetPosition(Me.tvMain)
        Else
            _lastMouseDown = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Starts a drag once the left button has moved more than 10 pixels from the press point. When
    ''' the drop succeeds on a different, valid target, the move is applied here.
    ''' </summary>
    Private Sub treeView_MouseMove(sender As Object, e As MouseEventArgs)
        Try
            If (tvMain.AllowDrop = False OrElse e.LeftButton <> MouseButtonState.Pressed) Then
                Exit Sub
            End If
            ReportExtensions.CloseWindows(False)

            Dim currentPosition = e.GetPosition(Me.tvMain)

            ' Example: a press at (40,100) and a move to (40,112) gives a vertical distance of 12,
            ' which is more than 10, so the drag starts.
            If (Math.Abs(currentPosition.X - _lastMouseDown.X) > 10.0) OrElse (Math.Abs(currentPosition.Y - _lastMouseDown.Y) > 10.0) Then
                Me.draggedItem = FindTreeViewSelectedItemContainer(tvMain, tvMain.SelectedItem)
                If Me.draggedItem IsNot Nothing Then
                    ' DoDragDrop blocks until the drop ends. By then treeView_Drop has set
                    ' _target, so the effect and the target together decide whether MoveItem runs.
                    If DragDrop.DoDragDrop(tvMain, tvMain.SelectedValue, DragDropEffects.Move) = DragDropEffects.Move AndAlso Me._target IsNot Nothing Then
                        If GetKey(draggedItem).Equals(GetKey(_target)) = False Then
                            If CheckDropTarget(draggedItem, Me._target) = True Then
                                MoveItem(draggedItem, Me._target)
                                Me._target = Nothing
                                Me.draggedItem = Nothing
                            End If
                        End If
                    Else
                        ' A cancelled or refused drop reselects the dragged item, because DragOver
                        ' may have moved the selection to the items passed over.
                        If Me.draggedItem IsNot Nothing Then
                            Me.draggedItem.IsSelected = True
                        End If
                        Me.draggedItem = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("Drag and drop - Error: {0}", ex.Message))
            RefreshViews()
        End Try
    End Sub


    Private Sub treeView_DragOver(sender As Object, e As DragEventArgs) Handles sv.DragOver
        Try
            ' Within 5 pixels of the scroll viewer's top or bottom edge, each DragOver scrolls by
            ' 15. Example: with ActualHeight 400, a pointer at Y=397 is above 395 and scrolls
            ' down.
            Dim threshold = 5.0
            Dim currentY = e.GetPosition(Me.sv).Y
            Dim delta = 15.0  ' Some distance

            ' Drag upward
            If currentY < threshold Then
                e.Effects = DragDropEffects.Scroll
                sv.ScrollToVerticalOffset(sv.VerticalOffset - delta)
                e.Handled = True
                Exit Sub
            End If

            ' Drag downward
            If currentY > sv.ActualHeight - threshold Then
                e.Effects = DragDropEffects.Scroll
                sv.ScrollToVerticalOffset(sv.VerticalOffset + delta)
                e.Handled = True
                Exit Sub
            End If

            Dim currentPosition = e.GetPosition(Me.tvMain)
            ' Outside the edge zones, the item under the pointer is highlighted as a drop target
            ' only if CheckDropTarget accepts it; otherwise the last highlight is cleared and the
            ' drop is refused.
            If (Math.Abs(currentPosition.X - _lastMouseDown.X) > 10.0) OrElse (Math.Abs(currentPosition.Y - _lastMouseDown.Y) > 10.0) Then
                Dim targetItem = FindTreeItem(TryCast(e.OriginalSource, UIElement))
                If CheckDropTarget(draggedItem, targetItem) = True Then
                    e.Effects = DragDropEffects.Move
                    lastDragOverItem = targetItem
                    targetItem.IsSelected = True
                Else
                    If lastDragOverItem IsNot Nothing Then
                        lastDragOverItem.IsSelected = False
                    End If
                    e.Effects = DragDropEffects.None
                End If
            End If
            e.Handled = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Records the TreeViewItem under the drop point as _target. The move itself runs in
    ''' treeView_MouseMove after DoDragDrop returns.
    ''' </summary>
    Private Sub treeView_Drop(sender As Object, e As DragEventArgs) Handles sv.Drop
        Try
            e.Effects = DragDropEffects.None
            e.Handled = True

            Dim targetItem = FindTreeItem(TryCast(e.OriginalSource, UIElement))
            If targetItem IsNot Nothing AndAlso Me.draggedItem IsNot Nothing Then
                Me._target = targetItem
                e.Effects = DragDropEffects.Move
            ElseIf Me.draggedItem IsNot Nothing Then
                Me.draggedItem.IsSelected = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the source node may be dropped on the target node. Root nodes never move,
    ''' reports cannot land on a root, and a node cannot drop on itself. Admin mode allows every
    ''' other case; otherwise both nodes need the same TreeType, and that type must not be Group.
    ''' </summary>
    Private Function CheckDropTarget(sourceItem As TreeViewItem, targetItem As TreeViewItem) As Boolean
        Dim result As Boolean = False
        If targetItem Is Nothing Then Return result
        If sourceItem Is Nothing Then Return result


        If GetKey(sourceItem).Equals(GetKey(targetItem)) = True Then Return result
        Dim src = TryCast(sourceItem.DataContext, IReportTreeNode)
        Dim tgt = TryCast(targetItem.DataContext, IReportTreeNode)

        If src Is Nothing Then Return result
        If tgt Is Nothing Then Return result

        If src.IsRoot Then Return result
        If tgt.IsRoot AndAlso src.IsReport Then Return result
        If ReportServerManager.AdminMode Then
            Return True
        End If
        If src.TreeType = tgt.TreeType Then

            If tgt.TreeType = ReportTreeType.Group Then
                Return False
            Else
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Walks up from node through ParentNode until the root. It returns True if ancestor is the
    ''' node itself or any node above it, which blocks moving a group into its own subtree.
    ''' </summary>
    Private Shared Function IsSameOrDescendant(node As ReportTree, ancestor As ReportTree) As Boolean
        Dim current = node
        While current IsNot Nothing
            If current.Key = ancestor.Key Then Return True
            If current.IsRoot Then Exit While
            current = current.ParentNode
        End While
        Return False
    End Function

    ''' <summary>
    ''' Reads the key of the group or report bound to a container. Containers that are null, have no
    ''' DataContext or hold other types return Nothing.
    ''' </summary>
    Private Function GetKey(tvItem As TreeViewItem) As Guid
        If tvItem Is Nothing Then Return Nothing
        If tvItem.DataContext Is Nothing Then Return Nothing

        If TypeOf tvItem.DataContext Is ReportTree Then
            Return CType(tvItem.DataContext, ReportTree).Key
        End If

        If TypeOf tvItem.DataContext Is Report Then
            Return CType(tvItem.DataContext, Report).Key
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Applies a move to the data according to the source and target types: report onto report,
    ''' report onto group, or group onto group. Any other pairing exits without changes. Each branch
    ''' saves the changed node and re-sorts the affected collections; the Finally block rebuilds the
    ''' tree and reselects the moved node.
    ''' </summary>
    Private Sub MoveItem(ByVal sourceItem As TreeViewItem, ByVal targetItem As TreeViewItem)
        UIServices.SetBusyState()

        If sourceItem Is Nothing OrElse targetItem Is Nothing OrElse sourceItem.DataContext Is Nothing OrElse targetItem.DataContext Is Nothing Then
            Exit Sub
        End If
        Dim srcGroup As ReportTree = Nothing
        Dim srcReport As Report = Nothing
        Dim tgtGroup As ReportTree = Nothing
        Dim tgtReport As Report = Nothing
        Dim selectedItem As IReportTreeNode = Nothing

        If TypeOf sourceItem.DataContext Is ReportTree Then
            srcGroup = TryCast(sourceItem.DataContext, ReportTree)

        ElseIf TypeOf sourceItem.DataContext Is Report Then
            srcReport = TryCast(sourceItem.DataContext, Report)

        Else
            Exit Sub
        End If

        If TypeOf targetItem.DataContext Is ReportTree Then
            tgtGroup = TryCast(targetItem.DataContext, ReportTree)
        ElseIf TypeOf targetItem.DataContext Is Report Then
            tgtReport = TryCast(targetItem.DataContext, Report)
        Else
            Exit Sub
        End If

        Try
            If srcReport IsNot Nothing AndAlso tgtReport IsNot Nothing Then
                ReportExtensions.CloseWindows(False)

                ' Sort numbers in the target group are validated before the moved report is placed
                ' among them.
                tgtReport.ReportTree.Reports.ValidateSortNbr()
                ' Across groups, the report is first reassigned and appended at the end; the old
                ' group then closes its gap by re-sorting.
                If srcReport.ReportTreeKey <> tgtReport.ReportTreeKey Then
                    Dim oldGroup = srcReport.ReportTree
                    srcReport.ReportTreeKey = tgtReport.ReportTreeKey
                    srcReport.ReportTree.Reports.Refresh()

                    ' SortNbr takes the target group's report count after the refresh, which puts
                    ' the moved report last before Reports.Move places it relative to the target
                    ' report.
                    srcReport.SortNbr = srcReport.ReportTree.Reports.Count
                    srcReport.Save(False)
                    If oldGroup.Key <> tgtReport.ReportTreeKey Then
                        oldGroup.Reports.Refresh()
                        oldGroup.Reports.SetCorrectlySort()
                    End If
                End If
                ReportServerManager.Reports.Refresh()
                ReportServerManager.Reports.Move(srcReport, tgtReport)
                selectedItem = srcReport
            ElseIf srcReport IsNot Nothing AndAlso tgtGroup IsNot Nothing Then
                ReportExtensions.CloseWindows(False)

                tgtGroup.Reports.ValidateSortNbr()
                Dim oldGroup = srcReport.ReportTree
                srcReport.ReportTreeKey = tgtGroup.Key
                srcReport.SortNbr = 0
                srcReport.Save(False)

                If oldGroup.Key <> tgtGroup.Key Then
                    oldGroup.Reports.Refresh()
                    oldGroup.Reports.SetCorrectlySort()
                End If

                If tgtGroup.Reports.Count > 0 Then
                    ReportServerManager.Reports.Refresh()
                    ReportServerManager.Reports.Move(srcReport, tgtGroup.Reports(0))
                Else
                    srcReport.SortNbr = 1
                    srcReport.Save(False)
                End If
                selectedItem = srcReport
            ElseIf srcGroup IsNot Nothing AndAlso tgtGroup IsNot Nothing Then
                ' Dropping a group onto itself or one of its descendants is ignored, so no cycle
                ' can form.
                If IsSameOrDescendant(tgtGroup, srcGroup) Then Exit Sub
                ReportExtensions.CloseWindows(False)
                Dim response As MessageBoxResult
                If tgtGroup.IsRoot Then
                    response = MessageBoxResult.Yes
                Else
                    response = MessageBox.Show(String.Format(RptSrvUIStrings.MsgQstnInsertGroupAsSubgroup, srcGroup.DisplayName, tgtGroup.DisplayName), RptSrvUIStrings.MsgTitleMove, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                End If
                If response = MessageBoxResult.Yes Then
                    ' Parent key, father number, level, root and security are copied from the new
                    ' parent so the moved group inherits its place and access rules; its level is
                    ' the parent's level plus 1.
                    srcGroup.ParentNodeKey = tgtGroup.Key
                    srcGroup.NodeFather = tgtGroup.NodeNbr
                    srcGroup.NodeType = 1
                    srcGroup.NodeLevel = tgtGroup.NodeLevel + 1
                    srcGroup.NodeRoot = tgtGroup.NodeRoot
                    srcGroup.NodeSecurity = tgtGroup.NodeSecurity
                    srcGroup.Save(False)
                    ReportServerManager.ReportTrees.Refresh()
                    ReportServerManager.ReportTrees.Move(srcGroup, tgtGroup)
                Else

                    srcGroup.ParentNodeKey = tgtGroup.ParentNode.Key
                    srcGroup.NodeFather = tgtGroup.ParentNode.NodeNbr
                    srcGroup.NodeType = 1
                    srcGroup.NodeLevel = tgtGroup.ParentNode.NodeLevel + 1
                    srcGroup.NodeRoot = tgtGroup.ParentNode.NodeRoot
                    srcGroup.NodeSecurity = tgtGroup.ParentNode.NodeSecurity
                    srcGroup.Save(False)
                    ReportServerManager.ReportTrees.Refresh()
                    ReportServerManager.ReportTrees.Move(srcGroup, tgtGroup)
                End If
                selectedItem = srcGroup
            Else
                Exit Sub
            End If
        Finally
            ' Runs even if a step throws, but only after a move branch set selectedItem, so
            ' refused pairings leave the tree untouched.
            If selectedItem IsNot Nothing Then
                RefreshViews()
                SelectItem(ReportServerManager.FindNodeInTree(selectedItem))
            End If
        End Try
    End Sub
#End Region


#Region "Report search"
    ''' <summary>
    ''' Steps backward through the manager's search hits and stops at the first hit whose container
    ''' can be selected and focused. Hits without a realized container are skipped while the manager
    ''' reports a search result.
    ''' </summary>
    Private Sub BtnFindPrev_Click(sender As Object, e As RoutedEventArgs)
        If ReportServerManager Is Nothing Then Exit Sub
        If SelectItem(ReportServerManager.FindPrev(), True) Then Exit Sub

        While ReportServerManager.HasSearchResult
            If SelectItem(ReportServerManager.FindPrev(), True) Then Exit Sub
        End While

    End Sub
    ''' <summary>
    ''' Works like BtnFindPrev_Click, moving forward through the hits.
    ''' </summary>
    Private Sub BtnFindNext_Click(sender As Object, e As RoutedEventArgs)
        If ReportServerManager Is Nothing Then Exit Sub
        If SelectItem(ReportServerManager.FindNext(), True) Then Exit Sub

        While ReportServerManager.HasSearchResult
            If SelectItem(ReportServerManager.FindNext(), True) Then Exit Sub
        End While
    End Sub
#End Region


#Region "INotifyPropertyChanged Members"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Besides raising PropertyChanged, this reacts to IsInEditMode. Leaving edit mode saves the
    ''' selected group or report, which persists a rename, and re-enables dropping; entering edit
    ''' mode disables dropping so text editing and dragging do not conflict.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))

        If propertyName = NameOf(IsInEditMode) Then
            If Not Me._isInEditMode Then
                Dim selGrp = SelectedGroup
                If selGrp IsNot Nothing Then
                    selGrp.Save(False)
                End If
                Dim selRep = SelectedReport
                If selRep IsNot Nothing Then
                    selRep.Save(False)
                End If
                tvMain.AllowDrop = True
                sv.AllowDrop = True
            Else
                tvMain.AllowDrop = False
                sv.AllowDrop = False
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Binds two-way by default and calls OnIsFavoriteTreeChanged when the value changes.
    ''' </summary>
    Public Shared ReadOnly IsFavoriteTreeProperty As DependencyProperty = DependencyProperty.Register("IsFavoriteTree", GetType(Boolean), GetType(ReportTreesControl),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnIsFavoriteTreeChanged)))

    ''' <summary>
    ''' A bubbling routed event, so ancestor elements can react to a change of IsFavoriteTree.
    ''' </summary>
    Public Shared ReadOnly IsFavoriteTreeChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("IsFavoriteTreeChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ReportTreesControl))

    Public Custom Event IsFavoriteTreeChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(IsFavoriteTreeChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(IsFavoriteTreeChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Forwards only real value changes to the instance, which raises the routed event.
    ''' </summary>
    Private Shared Sub OnIsFavoriteTreeChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, ReportTreesControl).OnIsFavoriteTreeChanged()
        End If
    End Sub

    Protected Sub OnIsFavoriteTreeChanged()
        Dim args = New RoutedEventArgs(ReportTreesControl.IsFavoriteTreeChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    Public Event RptClicked As RptClickedEventHandler

    ''' <summary>
    ''' Raised for reports marked NoReport and carries their RepCode, so the host decides what
    ''' opening them means.
    ''' </summary>
    Protected Overridable Sub OnRptClicked(repCode As String)
        RaiseEvent RptClicked(Me, New RptClickedEventArgs(repCode))
    End Sub

End Class
