Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Picks one item of ItemsSource: typed text selects the single item whose display text starts
''' with it; otherwise Enter, F5 or the button open a BrowserWindow over ItemsSource, where a
''' double click or Enter on a row takes the item. The cells of DataGridItemSelectColumn host
''' this control.
''' </summary>
Partial Public Class ItemSelectControl

    ''' <summary>
    ''' Keeps SelectedItem, SelectedValue and the shown text in step. Setting SelectedItem derives
    ''' SelectedValue through SelectedValuePath and SearchText through DisplayMemberPath or
    ''' ToString. Setting SelectedValue finds the matching item in ItemsSource and sets
    ''' SelectedItem, which then runs that first path. The syncInProgress flag stops SelectedValue's
    ''' handler from searching ItemsSource again while SelectedItem's handler writes the value.
    ''' Typed text goes from the TextBox into SearchText only; Enter resolves it through
    ''' SelectFromText, F5 and the button open the browser. IsViewOnly makes the box read-only and
    ''' hides the button.
    ''' </summary>
    Private syncInProgress As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

#Region " Dependency Properties "

    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
        DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(ItemSelectControl), New FrameworkPropertyMetadata(Nothing))

    ''' <summary>
    ''' BindsTwoWayByDefault lets a binding write the selection back to its source without
    ''' Mode=TwoWay.
    ''' </summary>
    Public Shared ReadOnly SelectedItemProperty As DependencyProperty =
        DependencyProperty.Register("SelectedItem", GetType(Object), GetType(ItemSelectControl),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedItemChanged))

    Public Shared ReadOnly SelectedValueProperty As DependencyProperty =
        DependencyProperty.Register("SelectedValue", GetType(Object), GetType(ItemSelectControl),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedValueChanged))

    Public Shared ReadOnly SelectedValuePathProperty As DependencyProperty =
        DependencyProperty.Register("SelectedValuePath", GetType(String), GetType(ItemSelectControl), New FrameworkPropertyMetadata(String.Empty))

    Public Shared ReadOnly DisplayMemberPathProperty As DependencyProperty =
        DependencyProperty.Register("DisplayMemberPath", GetType(String), GetType(ItemSelectControl), New FrameworkPropertyMetadata(String.Empty))

    Public Shared ReadOnly SearchTextProperty As DependencyProperty =
        DependencyProperty.Register("SearchText", GetType(String), GetType(ItemSelectControl),
            New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSearchTextChanged))

    ''' <summary>
    ''' Prompt shares SearchText's handler, so changing either one refreshes the prompt's text and
    ''' visibility.
    ''' </summary>
    Public Shared ReadOnly PromptProperty As DependencyProperty =
        DependencyProperty.Register("Prompt", GetType(String), GetType(ItemSelectControl), New FrameworkPropertyMetadata("", AddressOf OnSearchTextChanged))

    Public Shared ReadOnly AllowManualEntriesProperty As DependencyProperty =
        DependencyProperty.Register("AllowManualEntries", GetType(Boolean), GetType(ItemSelectControl), New FrameworkPropertyMetadata(False))

    Public Shared ReadOnly IsViewOnlyProperty As DependencyProperty =
        DependencyProperty.Register("IsViewOnly", GetType(Boolean), GetType(ItemSelectControl), New FrameworkPropertyMetadata(False, AddressOf OnIsViewOnlyChanged))

    Public Shared ReadOnly DisplayToStringProperty As DependencyProperty =
        DependencyProperty.Register("DisplayToString", GetType(Boolean), GetType(ItemSelectControl), New FrameworkPropertyMetadata(False))

    <Bindable(True)>
    Public Property ItemsSource As IEnumerable
        Get
            Return CType(GetValue(ItemsSourceProperty), IEnumerable)
        End Get
        Set(value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    <Bindable(True)>
    Public Property SelectedItem As Object
        Get
            Return GetValue(SelectedItemProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedItemProperty, value)
        End Set
    End Property

    <Bindable(True)>
    Public Property SelectedValue As Object
        Get
            Return GetValue(SelectedValueProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedValueProperty, value)
        End Set
    End Property

    Public Property SelectedValuePath As String
        Get
            Return CStr(GetValue(SelectedValuePathProperty))
        End Get
        Set(value As String)
            SetValue(SelectedValuePathProperty, value)
        End Set
    End Property

    Public Property DisplayMemberPath As String
        Get
            Return CStr(GetValue(DisplayMemberPathProperty))
        End Get
        Set(value As String)
            SetValue(DisplayMemberPathProperty, value)
        End Set
    End Property

    <Bindable(True)>
    Public Property SearchText As String
        Get
            Return CStr(GetValue(SearchTextProperty))
        End Get
        Set(value As String)
            SetValue(SearchTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Grey hint shown while the text box is empty.
    ''' </summary>
    Public Property Prompt As String
        Get
            Return CStr(GetValue(PromptProperty))
        End Get
        Set(value As String)
            SetValue(PromptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' True keeps typed text that matches no item instead of opening the browser.
    ''' </summary>
    Public Property AllowManualEntries As Boolean
        Get
            Return CBool(GetValue(AllowManualEntriesProperty))
        End Get
        Set(value As Boolean)
            SetValue(AllowManualEntriesProperty, value)
        End Set
    End Property

    Public Property IsViewOnly As Boolean
        Get
            Return CBool(GetValue(IsViewOnlyProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsViewOnlyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' True shows the item's ToString instead of its DisplayMemberPath.
    ''' </summary>
    Public Property DisplayToString As Boolean
        Get
            Return CBool(GetValue(DisplayToStringProperty))
        End Get
        Set(value As Boolean)
            SetValue(DisplayToStringProperty, value)
        End Set
    End Property

#End Region

#Region " Change Handlers "

    Private Shared Sub OnSelectedItemChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctrl = DirectCast(d, ItemSelectControl)
        ' Example: an item with Id 7 and SelectedValuePath "Id" makes SelectedValue 7.
        ' OnSelectedValueChanged sees the flag and exits, so ItemsSource is not searched again.
        If ctrl.syncInProgress Then Exit Sub
        ctrl.syncInProgress = True
        ctrl.SelectedValue = ctrl.GetPathValue(e.NewValue, ctrl.SelectedValuePath)
        ' Nothing leaves the text unchanged, so clearing the selection keeps what the user typed,
        ' which manual entries depend on.
        If e.NewValue IsNot Nothing Then ctrl.SearchText = ctrl.GetDisplayText(e.NewValue)
        ctrl.syncInProgress = False
    End Sub

    Private Shared Sub OnSelectedValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctrl = DirectCast(d, ItemSelectControl)
        If ctrl.syncInProgress Then Exit Sub
        ' A value with no match sets SelectedItem to Nothing. If an item was selected, its handler
        ' then resets SelectedValue to Nothing; if nothing was selected, no change fires and
        ' SelectedValue keeps the unmatched value.
        ctrl.SelectedItem = ctrl.FindItemByValue(e.NewValue)
    End Sub

    Private Shared Sub OnSearchTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctrl = DirectCast(d, ItemSelectControl)
        ' The box is written only when it differs, so text that comes from typing is not written
        ' back into the box.
        If ctrl.tbxSearch.Text <> ctrl.SearchText Then ctrl.tbxSearch.Text = ctrl.SearchText
        ctrl.tbPrompt.Text = ctrl.Prompt
        ' The prompt shows only while SearchText is empty or Nothing.
        ctrl.tbPrompt.Visibility = If(String.IsNullOrEmpty(ctrl.SearchText), Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Shared Sub OnIsViewOnlyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctrl = DirectCast(d, ItemSelectControl)
        ctrl.tbxSearch.IsReadOnly = ctrl.IsViewOnly
        ctrl.btnBrowse.Visibility = If(ctrl.IsViewOnly, Visibility.Collapsed, Visibility.Visible)
    End Sub

    Private Sub tbxSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbxSearch.TextChanged
        ' Each keystroke updates SearchText and any binding on it but selects nothing; resolving
        ' the text waits for Enter.
        SearchText = tbxSearch.Text
    End Sub

    Private Sub tbxSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles tbxSearch.KeyDown
        ' In view-only mode Enter and F5 do nothing; the browse button is already hidden by
        ' OnIsViewOnlyChanged.
        If IsViewOnly Then Exit Sub
        If e.Key = Key.Enter Then
            SelectFromText()
        ElseIf e.Key = Key.F5 Then
            ' F5 is marked handled so it goes no further up the tree; Enter is not marked and
            ' keeps routing after SelectFromText.
            e.Handled = True
            OpenBrowser(tbxSearch.Text)
        End If
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click
        OpenBrowser(tbxSearch.Text)
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Shows the display text of value: an item of ItemsSource, a selected value or a text.
    ''' </summary>
    Public Sub SetSearchText(value As Object)
        ' Strings and Nothing are shown as they are. Any other value is first looked up as a
        ' SelectedValue and otherwise treated as the item itself. With SelectedValuePath "Id" and
        ' DisplayMemberPath "Name", 7 shows the name of the item with Id 7; with no match, 7 has
        ' no Name property and the text becomes empty.
        If value Is Nothing OrElse TypeOf value Is String Then
            SearchText = CStr(value)
        Else
            Dim item As Object = If(FindItemByValue(value), value)
            SearchText = GetDisplayText(item)
        End If
    End Sub

    ''' <summary>
    ''' Opens the browser over ItemsSource with searchText; the row double-clicked or taken with
    ''' Enter becomes SelectedItem. Closing the browser otherwise leaves the selection.
    ''' </summary>
    Public Sub OpenBrowser(searchText As String)
        ' Without items there is nothing to browse, so no window opens.
        If ItemsSource Is Nothing Then Exit Sub

        ' The owner is the window hosting the control, so the dialog stays above it; the search
        ' text starts from what was typed.
        Dim win As New BrowserWindow With {.Owner = Window.GetWindow(Me), .ItemsSource = ItemsSource, .SearchText = If(searchText, "")}
        ' Setting DialogResult to True closes the dialog and makes ShowDialog return True; the
        ' event is ignored while no row is selected.
        Dim takeRow As RoutedEventHandler = Sub(s, args) If win.SelectedItem IsNot Nothing Then win.DialogResult = True
        ' Handlers on the window catch the routed row events as they bubble up from the
        ' BrowserControl inside it.
        win.AddHandler(BrowserControl.RowDoubleClickEvent, takeRow)
        win.AddHandler(BrowserControl.RowEnterPressedEvent, takeRow)

        ' ShowDialog returns a nullable Boolean; only True counts, so closing the dialog any other
        ' way keeps the current selection and text.
        If win.ShowDialog() = True Then
            SelectedItem = win.SelectedItem
            ' Set here as well because picking the item that is already selected raises no change,
            ' and the box would otherwise keep the typed search text.
            SearchText = GetDisplayText(win.SelectedItem)
        End If
        tbxSearch.Focus()
    End Sub

    ''' <summary>
    ''' Empty text clears the selection. A single item whose display text starts with the text
    ''' is taken; with none and AllowManualEntries the text stays as typed, else the browser opens.
    ''' </summary>
    Private Sub SelectFromText()
        Dim text As String = tbxSearch.Text
        If String.IsNullOrWhiteSpace(text) Then
            SelectedItem = Nothing
            Exit Sub
        End If
        ' If the text already shows the selected item, Enter keeps the selection and opens
        ' nothing.
        If SelectedItem IsNot Nothing AndAlso GetDisplayText(SelectedItem) = text Then Exit Sub

        Dim matches As New List(Of Object)
        If ItemsSource IsNot Nothing Then
            For Each item As Object In ItemsSource
                ' A case-insensitive, culture-aware prefix match. With items "Bern", "Basel" and
                ' "Biel", "ba" matches only Basel and selects it, while "b" matches all three and
                ' opens the browser.
                If GetDisplayText(item).StartsWith(text, StringComparison.CurrentCultureIgnoreCase) Then matches.Add(item)
            Next
        End If

        If matches.Count = 1 Then
            SelectedItem = matches(0)
        ElseIf matches.Count = 0 AndAlso AllowManualEntries Then
            SelectedItem = Nothing
            SearchText = text
        Else
            ' More than one match, or no match without manual entries, opens the browser already
            ' filtered by the text.
            OpenBrowser(text)
        End If
    End Sub

    Private Function GetDisplayText(item As Object) As String
        If item Is Nothing Then Return ""
        ' A DisplayMemberPath that resolves to Nothing gives empty text rather than failing.
        If DisplayToString OrElse String.IsNullOrWhiteSpace(DisplayMemberPath) Then Return item.ToString
        Return If(GetPathValue(item, DisplayMemberPath), "").ToString
    End Function

    Private Function FindItemByValue(value As Object) As Object
        If value Is Nothing OrElse ItemsSource Is Nothing Then Return Nothing
        For Each item As Object In ItemsSource
            ' Object.Equals compares boxed values by type as well: a value of Integer 7 does not
            ' match a property of Long 7. The first item that matches is returned; an empty path
            ' compares the items themselves.
            If Object.Equals(GetPathValue(item, SelectedValuePath), value) Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Follows a dotted property path; an empty path gives the item itself.
    ''' </summary>
    Private Function GetPathValue(item As Object, path As String) As Object
        ' An empty path returns the item itself, which makes SelectedValue equal to SelectedItem
        ' when no SelectedValuePath is set.
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(path) Then Return item
        Dim result As Object = item
        For Each part As String In path.Split("."c)
            If result Is Nothing Then Return Nothing
            ' Each part is looked up on the current value's runtime type. For "Address.City" the
            ' code reads Address and then City; a missing property or a Nothing along the way
            ' gives Nothing.
            Dim prp As PropertyInfo = result.GetType.GetProperty(part)
            If prp Is Nothing Then Return Nothing
            result = prp.GetValue(result, Nothing)
        Next
        Return result
    End Function

#End Region

End Class
