' Hosts a tab control holding a favorites report tree and a main report tree, plus top-menu
' handlers that export, import and open editing windows for the ReportServerManager found in
' DataContext. The FavoriteTabVisibility dependency property drives the tab items' visibility, the
' tab border and whether the favorites tree is enabled, then raises a bubbling routed event.
' SelectedTabIndex keeps the tab control in step and saves the index to My.Settings while
' favorites are visible. On Loaded the control picks the main tab when no favorites exist,
' otherwise the last saved tab.
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Controls

Partial Public Class RptTreeViewControl
    Inherits UserControl

    Private _isInEditMode As Boolean = False
    Private oldText As String
    Private _copyClicked As Boolean
    ''' <summary>
    ''' Holds the tab control's border brush while favorites are hidden so it can be put back when
    ''' they are shown again.
    ''' </summary>
    Private _favTabBorderBrush As System.Windows.Media.Brush
    ''' <summary>
    ''' Defaults to Visible and binds two-way by default; changes are routed through
    ''' OnFavoriteTabVisibilityChanged.
    ''' </summary>
    Public Shared ReadOnly FavoriteTabVisibilityProperty As DependencyProperty = DependencyProperty.Register("FavoriteTabVisibility", GetType(Visibility), GetType(RptTreeViewControl), New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnFavoriteTabVisibilityChanged))
    Private _selectedTabIndex As Integer
    Private ReadOnly Property ReportServerManager As ReportServerManager
        Get
            ' Nothing when DataContext is not a ReportServerManager.
            Return TryCast(DataContext, ReportServerManager)
        End Get
    End Property
    Public Property FavoriteTabVisibility() As Visibility
        Get
            Return CType(GetValue(FavoriteTabVisibilityProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(FavoriteTabVisibilityProperty, value)
        End Set

    End Property

    Public Property SelectedTabIndex() As Integer
        Get
            Return _selectedTabIndex
        End Get
        Set(ByVal value As Integer)
            ' Unchanged values are ignored. The index is saved only while favorites are visible
            ' and only when it differs from the stored one, so forcing index 1 while favorites are
            ' hidden leaves the user's saved tab untouched.
            If _selectedTabIndex <> value Then
                _selectedTabIndex = value
                tbCtrlRptTrees.SelectedIndex = value
                If FavoriteTabVisibility = Visibility.Visible AndAlso My.Settings.LastTabIndex <> _selectedTabIndex Then
                    My.Settings.LastTabIndex = _selectedTabIndex
                    My.Settings.Save()

                End If
            End If
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        Me.InitializeComponent()
    End Sub

    Private Shared Sub OnFavoriteTabVisibilityChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Forwards only real changes to the instance method.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, RptTreeViewControl).OnFavoriteTabVisibilityChanged()
        End If
    End Sub

    Private Sub RptTreeViewControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If FavoriteTabVisibility = Visibility.Visible Then
            ' Counts favorite nodes in the favorites tree; with none, the main tab (index 1) is
            ' shown instead of the saved one.
            Dim l = From itm In FavReportTree.tvMain.Items Where TryCast(itm, IReportTreeNode).IsFavorite
            If l.Count = 0 Then
                SelectedTabIndex = 1
            Else
                SelectedTabIndex = My.Settings.LastTabIndex
            End If
        End If
    End Sub

    Private Sub MnuTopExportAll_Click(sender As Object, e As RoutedEventArgs)
        ' Each export first calls CloseWindows(False), then builds an ExportData over the current
        ' manager.
        CloseWindows(False)
        Dim exportData As New ExportData(ReportServerManager)
        exportData.ExportAll()
    End Sub

    Private Sub MnuTopExportDefault_Click(sender As Object, e As RoutedEventArgs)
        ' Exits silently, before closing any windows, when there is no default group; the user
        ' export does the same for UserGroup.
        If (ReportServerManager.DefaultGroup Is Nothing) Then Exit Sub
        CloseWindows(False)
        Dim exportData As New ExportData(ReportServerManager)
        exportData.Export(ReportServerManager.DefaultGroup)
    End Sub

    Private Sub MnuTopExportUser_Click(sender As Object, e As RoutedEventArgs)
        If (ReportServerManager.UserGroup Is Nothing) Then Exit Sub
        CloseWindows(False)
        Dim exportData As New ExportData(ReportServerManager)
        exportData.Export(ReportServerManager.UserGroup)
    End Sub

    Private Sub MnuTopExportVariables_Click(sender As Object, e As RoutedEventArgs)
        CloseWindows(False)
        Dim exportData As New ExportData(ReportServerManager)
        exportData.ExportVariables(Nothing)
    End Sub

    Private Sub MnuTopImportAll_Click(sender As Object, e As RoutedEventArgs)
        CloseWindows(False)
        Dim importData As New ImportData(ReportServerManager)
        ' The main tree is reloaded only when ImportAll reports success.
        If importData.ImportAll Then
            MainRptTree.RefreshTree()
        End If

    End Sub

    Private Sub MnuTopGroupsTranslate_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New RptGroupsLanguagesWindow With {.DataContext = ReportServerManager}
        ' Lets the modeless WPF window receive keyboard input when it runs under a Windows Forms
        ' message loop.
        System.Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(dlg)
        dlg.Show()
    End Sub

    Private Sub MnuTopParamTypes_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New RptParamTypesWindow With {.DataContext = ReportServerManager.ParameterTypes}
        System.Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(dlg)
        dlg.Show()
    End Sub

    Private Sub MnuTopVariables_Click(sender As Object, e As RoutedEventArgs)
        ' Shows the current values of the @variables that reports read.
        ReportServerManager.Variables.RefreshVariables()
        Dim dlg As New EditVariablesWindow With {.DataContext = ReportServerManager.Variables}
        dlg.ShowDialog()
    End Sub

    Private Sub MnuTopAdminMode_Click(sender As Object, e As RoutedEventArgs)
        ' The admin window shares this control's DataContext and is shown modally.
        Dim wnd = New AdminWindow With {.DataContext = DataContext}
        wnd.ShowDialog()
    End Sub

    Protected Sub OnFavoriteTabVisibilityChanged()
        Dim newEventArgs As New RoutedEventArgs(FavoriteTabVisibilityChangedEvent)
        tbitmFavRptTree.Visibility = FavoriteTabVisibility
        tbItmMainRptTree.Visibility = FavoriteTabVisibility
        ' Collapsed and Hidden are treated alike: the main tab is forced, the border removed and
        ' the favorites tree disabled. Both tab items take the same visibility.
        If FavoriteTabVisibility = Visibility.Collapsed OrElse FavoriteTabVisibility = Visibility.Hidden Then
            SelectedTabIndex = 1
            ' The guard keeps the saved brush: after a first hide BorderBrush is Nothing, so a
            ' later Collapsed-to-Hidden change does not overwrite it.
            If tbCtrlRptTrees.BorderBrush IsNot Nothing Then _favTabBorderBrush = tbCtrlRptTrees.BorderBrush
            tbCtrlRptTrees.BorderBrush = Nothing
            FavReportTree.IsEnabled = False
        Else
            ' Since the default is Visible and the callback fires only on change, a switch to
            ' Visible always follows a hidden state in which the brush was saved.
            tbCtrlRptTrees.BorderBrush = _favTabBorderBrush
            FavReportTree.IsEnabled = True
        End If
        ' Raised after all updates so handlers see the final tab state.
        Me.RaiseEvent(newEventArgs)
    End Sub

    Public Shared ReadOnly FavoriteTabVisibilityChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent(
        "FavoriteTabVisibilityChanged",
        RoutingStrategy.Bubble,
        GetType(RoutedEventHandler),
        GetType(RptTreeViewControl))

    ''' <summary>
    ''' Routes VB AddHandler, RemoveHandler and RaiseEvent through the registered routed event so it
    ''' bubbles like any WPF event.
    ''' </summary>
    Public Custom Event FavoriteTabVisibilityChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(FavoriteTabVisibilityChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(FavoriteTabVisibilityChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


End Class
