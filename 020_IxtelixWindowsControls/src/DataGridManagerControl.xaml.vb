Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.Core
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Windows.Tools.UIHelper
Imports System.Xml.Serialization


Partial Public Class DataGridManagerControl

    Private _dgSetting As DgSetting

    ''' <summary>
    ''' InitializeComponent builds the XAML tree, and the named elements such as cboViews and
    ''' dgColumns stay Nothing until it has run.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The layout shown: the DgSetting given as DataContext, or the one of the other user after
    ''' "Standard" switched between the personal and the shared default layout.
    ''' </summary>
    Public ReadOnly Property DgSetting As DgSetting
        Get
            Return _dgSetting
        End Get
    End Property

    Private Sub DataGridManagerControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _dgSetting = TryCast(e.NewValue, DgSetting)
        ShowSetting()
    End Sub

    ''' <summary>
    ''' Rows are in display order (DgColSettings sorts by DisplayIndex). The shared default layout
    ''' can only be changed in admin mode.
    ''' </summary>
    Private Sub ShowSetting()
        dgColumns.ItemsSource = Nothing
        txtViewName.Text = ""
        If _dgSetting Is Nothing Then Exit Sub

        Dim isReadOnly As Boolean = DgManager.Current.CurrentUser.IsGlobal AndAlso Not DgManager.Current.AdminMode
        txtViewName.Text = _dgSetting.ToString
        chkDefault.IsChecked = DgManager.Current.CurrentUser.IsGlobal
        chkReadOnly.IsChecked = isReadOnly
        dgColumns.IsReadOnly = isReadOnly
        dgColumns.AllowDragDrop = Not isReadOnly
        _dgSetting.Columns.SetDefaultSort()
        dgColumns.ItemsSource = _dgSetting.Columns
    End Sub

    ''' <summary>
    ''' Switches between the personal and the shared default layout of the same grid.
    ''' </summary>
    Private Sub chkDefault_Click(sender As Object, e As RoutedEventArgs) Handles chkDefault.Click
        If _dgSetting Is Nothing OrElse DgManager.Current.CurrentDG Is Nothing Then Exit Sub
        If chkDefault.IsChecked = DgManager.Current.CurrentUser.IsGlobal Then Exit Sub

        DgManager.Current.CurrentDgSetting = _dgSetting
        DgManager.Current.SwitchUser()
        _dgSetting = If(DgManager.Current.CurrentDgSetting, DgManager.Current.LoadDataGridSetting(DgManager.Current.CurrentDG, DgManager.Current.CurrentDG.DgNameHasPriority))
        DgManager.Current.CurrentDgSetting = _dgSetting
        ShowSetting()
    End Sub

    Private Sub dgColumns_CheckDropTarget(sender As Object, e As CheckDropTargetRoutedEventArgs) Handles dgColumns.CheckDropTarget
        e.IsValid = TypeOf e.DraggedItem.Item Is DgColSetting AndAlso TypeOf e.TargetItem.Item Is DgColSetting
    End Sub

    ''' <summary>
    ''' A row dropped on another takes that row's position; the rows between move up or down.
    ''' </summary>
    Private Sub dgColumns_DroppedSuccessful(sender As Object, e As DroppedSuccessfulRoutedEventArgs) Handles dgColumns.DroppedSuccessful
        _dgSetting.Columns.Move(CType(e.DraggedItem.Item, DgColSetting), CType(e.TargetItem.Item, DgColSetting))
        dgColumns.Items.Refresh()
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
        dgColumns.CommitEdit()
        DgManager.Current.Save()
    End Sub

    Private Sub cmdSaveAndApply_Click(sender As Object, e As RoutedEventArgs) Handles cmdSaveAndApply.Click
        dgColumns.CommitEdit()
        DgManager.Current.Save()
        CloseWindow(True)
    End Sub

    ''' <summary>
    ''' Drops the changes made since the last save and closes.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        dgColumns.CancelEdit()
        If _dgSetting IsNot Nothing Then _dgSetting.Columns.RejectChanges()
        CloseWindow(False)
    End Sub

    ''' <summary>
    ''' Reads the layout again from the grid as it is now.
    ''' </summary>
    Private Sub cmdRefresh_Click(sender As Object, e As RoutedEventArgs) Handles cmdRefresh.Click
        Dim dg As EntityDataGridWithDgMngr = DgManager.Current.CurrentDG
        If dg Is Nothing Then Exit Sub
        DgManager.Current.SetDataGridSettings(dg, dg.DgNameHasPriority)
        ShowSetting()
    End Sub

    ''' <summary>
    ''' Writes the layout to a file of the user's choice (DgManager.Export).
    ''' </summary>
    Private Sub cmdSaveAs_Click(sender As Object, e As RoutedEventArgs) Handles cmdSaveAs.Click
        If _dgSetting Is Nothing Then Exit Sub
        Dim dlg As New Microsoft.Win32.SaveFileDialog With {.DefaultExt = ".xml", .Filter = "XML (*.xml)|*.xml", .FileName = _dgSetting.Name}
        If dlg.ShowDialog(GetWindow(Me)) = True Then DgManager.Current.Export(_dgSetting, dlg.FileName)
    End Sub

    ''' <summary>
    ''' The control lives in DgManagerWindow, which is shown modally.
    ''' </summary>
    Private Sub CloseWindow(result As Boolean)
        Dim win As Window = Window.GetWindow(Me)
        If win IsNot Nothing Then win.DialogResult = result
    End Sub

End Class
