' Shows a list of items in a WPF DataGrid with a free-text search box, a per-column filter row and
' named filters stored through the items' data set. ItemsSource is copied into _itemsCollection
' and wrapped in a CollectionViewSource, and the resulting view (listView) feeds dgvResult; each
' search or filter works by replacing listView.Filter with a predicate. The property array props,
' taken from the first item's type, drives both the filter controls generated in grid0 and the
' predicates that read them back, so grid0's child order must stay in step with props.
' Dependency-property callbacks hand each change to an instance method that updates the grid and
' raises a bubbling routed event of the same name. Saved filters are reloaded after ItemsSource or
' UserLogin changes and applied with FilterLoad followed by FilterApply, and the default one is
' applied once the grid has loaded.
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports Ixtelix.Core
Imports Ixtelix.Data
Imports System.ComponentModel
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Windows.Controls.Core
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Partial Public Class BrowserControl
    Inherits UserControl

#Region "Privat Fields"

    ''' <summary>
    ''' Complete ungrouped and unsorted List of Items.
    ''' </summary>
    ''' <remarks></remarks>
    Private _itemsCollection As List(Of Object)
    ''' <summary>
    ''' Set by GenerateFilter once grid0 holds controls for every entry of props. It is cleared when
    ''' columns are reordered or when the grid's manager window closes, so the next FilterOpen
    ''' rebuilds the filter row from the current property order.
    ''' </summary>
    Private isFilterGenerated As Boolean = False
    ''' <summary>
    ''' Used to group and sort the List by given parameters.
    ''' </summary>
    ''' <remarks></remarks>
    Private sourceList As System.Windows.Data.CollectionViewSource
    ''' <summary>
    ''' Saved filters shown in cbFilters. LoadBrowserFilterList refills it with a blank
    ''' BrowserFilter at index 0, then the user's filters, then those saved without a login, and
    ''' other code treats index 0 as "no saved filter". It is ReadOnly, so the ItemsSource that the
    ''' constructor gives cbFilters always stays on this same collection.
    ''' </summary>
    Private ReadOnly filterList As ObservableCollection(Of BrowserFilter)

    ''' <summary>
    ''' Gets the List in the processed state of Grouping, Sorting, and Filtering.
    ''' </summary>
    ''' <remarks></remarks>
    Private listView As ICollectionView
    ''' <summary>
    ''' Collection of the original Properties of the current items instance.
    ''' </summary>
    ''' <remarks></remarks>
    Private origProps As List(Of PropertyInfo)
    ''' <summary>
    ''' Collection of Properties to be shown in the view.
    ''' </summary>
    ''' <remarks></remarks>
    Private props() As PropertyInfo
    ''' <summary>
    ''' Subset of props whose GetDisplayAutoGenerateFilter is true. IsFilterActive uses it to decide
    ''' which generated filter inputs are enabled.
    ''' </summary>
    Private filterProps As List(Of PropertyInfo)
    ''' <summary>
    ''' Subset of props whose GetIsSearchable is true. Search compares the search text only against
    ''' these properties.
    ''' </summary>
    Private searchableProps As List(Of PropertyInfo)
    ''' <summary>
    ''' Separator between name=value pairs in a stored filter string, for example
    ''' Name=abc&lt;;&gt;Amount(MIN)=10. CreateFilterString writes it and ParseFilterString splits
    ''' on it, so both must keep using this same value.
    ''' </summary>
    Private filterDelimiter As String = "<;>"
    ''' <summary>
    ''' True when the last tbxSearch edit happened while the box had focus. When a search leaves no
    ''' rows, SearchApply clears it only if this is False, so text the user is still typing is kept
    ''' even without matches.
    ''' </summary>
    Private textChanged As Boolean = False
    ''' <summary>
    ''' Re-entrancy guard between tbxSearch.Text and the SearchText property. While it is set,
    ''' OnSearchTextChanged neither copies the value back into the box nor runs a search, which
    ''' stops the two from triggering each other.
    ''' </summary>
    Private setSearchTextInProgress As Boolean

#End Region

#Region "Ctor"

    ''' <summary>
    ''' Creates the CollectionViewSource and the saved-filter list before any ItemsSource arrives,
    ''' so the ItemsSource callback and LoadBrowserFilterList can use them. cbFilters is bound to
    ''' filterList and shows each entry's DisplayName.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        sourceList = New System.Windows.Data.CollectionViewSource
        filterList = New ObservableCollection(Of BrowserFilter)
        cbFilters.Items.Clear()
        cbFilters.ItemsSource = filterList
        cbFilters.DisplayMemberPath = "DisplayName"

    End Sub

#End Region

#Region "Dependency Properties"

    ''' <summary>
    ''' DependencyProperty for <see cref="AllowEditable"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly AllowEditableProperty As DependencyProperty =
        DependencyProperty.Register("AllowEditable", GetType(Boolean), GetType(BrowserControl),
            New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnAllowEditableChanged))


    ''' <summary>
    ''' DependencyProperty for <see cref="SearchText"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly SearchTextProperty As DependencyProperty =
        DependencyProperty.Register("SearchText", GetType(String), GetType(BrowserControl),
            New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSearchTextChanged))

    ''' <summary>
    ''' DependencyProperty for <see cref="UserLogin"/> property.
    ''' Change UserLogin value with this property at none wpf-viewmodel and bindable from wpf-viewmodel
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly UserLoginProperty As DependencyProperty =
        DependencyProperty.Register("UserLogin", GetType(String), GetType(BrowserControl),
            New FrameworkPropertyMetadata(Environment.UserName, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnUserLoginChanged))
    ''' <summary>
    ''' DependencyProperty for <see cref="SelectedItem"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly SelectedItemProperty As DependencyProperty =
        DependencyProperty.Register("SelectedItem", GetType(Object), GetType(BrowserControl),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedItemChanged))

    ''' <summary>
    ''' Defaults to -1 for no selection. OnSelectedIndexChanged ignores any value outside 0 to the
    ''' item count minus one.
    ''' </summary>
    Public Shared ReadOnly SelectedIndexProperty As DependencyProperty =
        DependencyProperty.Register("SelectedIndex", GetType(Integer), GetType(BrowserControl),
            New FrameworkPropertyMetadata(-1, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedIndexChanged))

    ''' <summary>
    ''' Property name that GetPropValue uses to read SelectedValue from SelectedItem. The lookup
    ''' ignores case, and an empty or blank path yields Nothing.
    ''' </summary>
    Public Shared ReadOnly SelectedValuePathProperty As DependencyProperty =
        DependencyProperty.Register("SelectedValuePath", GetType(String), GetType(BrowserControl),
            New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedValuePathChanged))
    ''' <summary>
    ''' Read-only key, so only this class can set SelectedValue. It does so through SetValue with
    ''' this key in OnSelectedItemChanged and OnSelectedValuePathChanged, so that bindings on
    ''' SelectedValue are notified.
    ''' </summary>
    Public Shared ReadOnly SelectedValueProperty As DependencyPropertyKey =
        DependencyProperty.RegisterReadOnly("SelectedValue", GetType(Object), GetType(BrowserControl),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None, AddressOf OnSelectedValueChanged))

    ''' <summary>
    ''' Not two-way: the control never writes a collection back to the binding source. It only
    ''' copies the items into _itemsCollection.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
        DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(BrowserControl),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None, AddressOf OnItemsSourceChanged))

    ''' <summary>
    ''' Decides whether the Ctrl+Shift click on txtQuantity may switch admin mode on;
    ''' ActivateAdminMode checks it.
    ''' </summary>
    Public Shared ReadOnly AllowAdminModeProperty As DependencyProperty =
        DependencyProperty.Register("AllowAdminMode", GetType(Boolean), GetType(BrowserControl),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.None, AddressOf OnAllowAdminModeChanged))

    ''' <summary>
    ''' While admin mode is on, AllowEditable alone decides whether the grid can be edited. While it
    ''' is off, IsGridEditable on the ItemsSource type must also allow it.
    ''' </summary>
    Public Shared ReadOnly IsAdminModeOnProperty As DependencyProperty =
        DependencyProperty.Register("IsAdminModeOn", GetType(Boolean), GetType(BrowserControl),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.None, AddressOf OnIsAdminModeOnChanged))

    ''' <summary>
    ''' Chooses between the default and the small set of search buttons; OnVisualStateChanged
    ''' switches their visibility.
    ''' </summary>
    Public Shared ReadOnly VisualStateProperty As DependencyProperty =
        DependencyProperty.Register("VisualState", GetType(BrowserVisualState), GetType(BrowserControl),
            New FrameworkPropertyMetadata(BrowserVisualState.Default, FrameworkPropertyMetadataOptions.None, AddressOf OnVisualStateChanged))

    ''' <summary>
    ''' Passed on unchanged to dgvResult.SelectionMode by OnSelectionModeChanged.
    ''' </summary>
    Public Shared ReadOnly SelectionModeProperty As DependencyProperty =
        DependencyProperty.Register("SelectionMode", GetType(DataGridSelectionMode), GetType(BrowserControl),
            New FrameworkPropertyMetadata(DataGridSelectionMode.Single, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectionModeChanged))

    ''' <summary>
    ''' Passed on unchanged to dgvResult.SelectionUnit by OnSelectionUnitChanged.
    ''' </summary>
    Public Shared ReadOnly SelectionUnitProperty As DependencyProperty =
        DependencyProperty.Register("SelectionUnit", GetType(DataGridSelectionUnit), GetType(BrowserControl),
            New FrameworkPropertyMetadata(DataGridSelectionUnit.FullRow, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectionUnitChanged))

    ''' <summary>
    ''' Mirrors dgvResult.SelectedItems. dgvResult_SelectionChanged sets it to Nothing and back on
    ''' each selection change, so the callback and event fire even though the grid keeps the same
    ''' list instance.
    ''' </summary>
    Public Shared ReadOnly SelectedItemsProperty As DependencyProperty =
        DependencyProperty.Register("SelectedItems", GetType(IList), GetType(BrowserControl),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedItemsChanged))

    ''' <summary>
    ''' Optional fixed condition, a property name and value, that every search and filter predicate
    ''' also enforces through IsFilterPropValueValid, unless the ShowAll box is checked.
    ''' </summary>
    Public Shared ReadOnly FilterPropertyProperty As DependencyProperty =
        DependencyProperty.Register("FilterProperty", GetType(FilterProperty), GetType(BrowserControl),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnFilterPropertyChanged))

#End Region

#Region "Dependency Property Wrappers"

    ''' <summary>
    ''' Defaults to True. A change runs OnAllowEditableChanged, which sets the grid and its columns
    ''' read-only or editable.
    ''' </summary>
    <Category("Data"), Bindable(True), DefaultValue(True)> _
    Public Property AllowEditable() As Boolean

        Get
            ' GetValue returns Object. The implicit conversion to Boolean here, as in the other
            ' wrappers and the callbacks' casts, relies on Option Strict being off.
            Return GetValue(AllowEditableProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(AllowEditableProperty, value)
        End Set

    End Property

    ''' <summary>
    ''' Changing the value of the <see cref="SearchText"/> property value will cause a search in the view directly.
    ''' </summary>
    ''' <remarks></remarks>
    <Category("Data"), Bindable(True), DefaultValue("")> _
    Public Property SearchText() As String
        Get
            Return GetValue(SearchTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SearchTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' To define the user name or the logon.
    ''' </summary>
    ''' <remarks></remarks>
    <Category("Data"), Bindable(True), DefaultValue("Current User")> _
    Public Property UserLogin() As String
        Get
            Return GetValue(UserLoginProperty)
        End Get
        Set(ByVal value As String)
            SetValue(UserLoginProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Two-way selection. Setting it pushes the item into dgvResult, and OnSelectedItemChanged also
    ''' updates SelectedIndex and SelectedValue.
    ''' </summary>
    <Category("Data"), Bindable(True)> _
    Public Property SelectedItem() As Object
        Get
            Return GetValue(SelectedItemProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(SelectedItemProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Just to set the Index, and from a Grid - View to set it by User-Interaction
    ''' </summary>
    ''' <remarks></remarks>
    <Category("Data"), Bindable(True), DefaultValue(-1)> _
    Public Property SelectedIndex() As Integer
        Get
            Return GetValue(SelectedIndexProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(SelectedIndexProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the property path that is used to get the <see cref="SelectedValue"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    <Category("Data"), Bindable(True), DefaultValue("")> _
    Public Property SelectedValuePath() As String
        Get
            Return GetValue(SelectedValuePathProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SelectedValuePathProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the value of the <see cref="SelectedItem"/> property determined by the <see cref="SelectedValuePath"/>.
    ''' </summary>
    <Category("Data"), Bindable(True)> _
    Public ReadOnly Property SelectedValue() As Object
        Get
            ' Computed on every read from the current SelectedItem and path, not read from the
            ' dependency property. The stored value is kept in step separately so that change
            ' notification works.
            Return GetPropValue(SelectedItem, SelectedValuePath)
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets a source for the items.
    ''' </summary>
    ''' <remarks></remarks>
    <Category("Data"), Bindable(True)> _
    Public Property ItemsSource() As IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(ByVal value As IEnumerable)
            ' Setting Nothing first makes the change callback run even when the same collection is
            ' assigned again, because the property system skips callbacks for an unchanged value.
            ' The control therefore clears and then rebuilds its snapshot, view and properties.
            ' Bindings and direct SetValue calls do not pass through this wrapper.
            MyBase.SetValue(ItemsSourceProperty, Nothing)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether the admin mode is allowed.
    ''' </summary>
    ''' <remarks></remarks>
    <Category("Data"), Bindable(True)> _
    Public Property AllowAdminMode() As Boolean
        Get
            Return GetValue(AllowAdminModeProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(AllowAdminModeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether the admin mode is on or off.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsAdminModeOn() As Boolean
        Get
            Return GetValue(IsAdminModeOnProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsAdminModeOnProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the visual state of the <see cref="BrowserControl"/>.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property VisualState() As BrowserVisualState
        Get
            Return GetValue(VisualStateProperty)
        End Get
        Set(ByVal value As BrowserVisualState)
            SetValue(VisualStateProperty, value)
        End Set
    End Property

    Public Property SelectionMode() As DataGridSelectionMode
        Get
            Return GetValue(SelectionModeProperty)
        End Get
        Set(ByVal value As DataGridSelectionMode)
            SetValue(SelectionModeProperty, value)
        End Set
    End Property

    Public Property SelectionUnit() As DataGridSelectionUnit
        Get
            Return GetValue(SelectionUnitProperty)
        End Get
        Set(ByVal value As DataGridSelectionUnit)
            SetValue(SelectionUnitProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the list of the selected items of the grid.
    ''' </summary>
    Public Property SelectedItems() As IList
        Get
            Return GetValue(SelectedItemsProperty)
        End Get
        Set(ByVal value As IList)
            SetValue(SelectedItemsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the FilterProperty which will be in the showrow filter be integrated. Just give PropertyName and PropertyValue to the Filterproperty for working filter
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FilterProperty() As FilterProperty
        Get
            Return GetValue(FilterPropertyProperty)
        End Get
        Set(ByVal value As FilterProperty)
            SetValue(FilterPropertyProperty, value)
        End Set
    End Property

#End Region

#Region "Dependency Property Change Handlers"

    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnAllowEditableChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Each static callback acts only when the value really changed. It then casts the source
        ' to BrowserControl and hands off to the instance method of the same name, which does the
        ' work and raises the routed event.
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnAllowEditableChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnSearchTextChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' The instance handler uses setSearchTextInProgress to tell whether the change came from
        ' typing in tbxSearch.
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnSearchTextChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnUserLoginChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' A different login means a different set of user filters, so the instance handler reloads
        ' filterList.
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnUserLoginChanged()
        End If
    End Sub


    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnSelectedItemChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Reached both when callers set SelectedItem and when dgvResult_SelectionChanged copies
        ' the grid's selection. An unchanged item ends that round trip here.
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnSelectedItemChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnSelectionModeChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnSelectionModeChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnSelectionUnitChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnSelectionUnitChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnSelectedItemsChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' dgvResult_SelectionChanged sets Nothing first, so when a list was set before, this fires
        ' twice per selection change: once for Nothing and once for the grid's list.
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnSelectedItemsChanged()
        End If
    End Sub


    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnSelectedIndexChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Changes made by OnSelectedItemChanged land here too. OnSelectedIndexChanged then sets
        ' SelectedItem to the same item, which does not trigger again.
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnSelectedIndexChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnSelectedValuePathChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, BrowserControl).OnSelectedValuePathChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnSelectedValueChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            ' SelectedValue changes only through the read-only key, so this fires after
            ' OnSelectedItemChanged or OnSelectedValuePathChanged computes a different value.
            CType(source, BrowserControl).OnSelectedValueChanged()
        End If
    End Sub


    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnItemsSourceChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

        ' Rebuilds everything derived from the items. Order matters: listView must exist before
        ' InitProperties runs, because InitProperties calls CheckFilterProperty, which may set a
        ' filter on the view.
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source

            ' Detaches from the previous collection first, so its change notifications no longer
            ' rebuild this control's snapshot. The weak event manager is used on both sides, so
            ' the source collection does not keep the control alive.
            If TypeOf e.OldValue Is INotifyCollectionChanged Then
                CollectionChangedEventManager.RemoveHandler(CType(e.OldValue, INotifyCollectionChanged), AddressOf b.ItemsSource_CollectionChanged)
            End If

            ' A Nothing source empties the snapshot, view, grid and property array. origProps and
            ' the controls already in grid0 are left as they were.
            If e.NewValue Is Nothing Then
                b._itemsCollection = Nothing
                b.sourceList.Source = b._itemsCollection
                b.listView = Nothing
                b.dgvResult.ItemsSource = Nothing
                b.props = Nothing
            Else
                ' Editability table. With admin mode on, the grid is editable exactly when
                ' AllowEditable is True. With admin mode off, IsGridEditable on the collection's
                ' runtime type is also required. AllowEditable False gives read-only in both
                ' branches.
                If b.IsAdminModeOn Then
                    If b.AllowEditable Then
                        b.dgvResult.IsReadOnly = False
                    Else
                        b.dgvResult.IsReadOnly = True
                    End If
                Else
                    If b.AllowEditable Then
                        b.dgvResult.IsReadOnly = Not e.NewValue.GetType.IsGridEditable
                    Else
                        b.dgvResult.IsReadOnly = True
                    End If
                End If

                ' Snapshot copy: the grid shows this list, not ItemsSource itself, so later
                ' changes to the source appear only after ItemsSource_CollectionChanged rebuilds
                ' it. An empty collection gives an empty list, and InitProperties then leaves the
                ' properties untouched.
                b._itemsCollection = CType(e.NewValue, IEnumerable).Cast(Of Object)().ToList()
                b.sourceList.Source = b._itemsCollection
                ' Reading View after assigning Source gives the view over the new list. The grid
                ' is bound to this view, so every filter set on listView applies to the rows
                ' shown.
                b.listView = b.sourceList.View
                b.dgvResult.ItemsSource = b.listView

                ' Reads the properties from the first item's type, so all later filter and search
                ' code depends on that one type.
                b.InitProperties()

                ' Only sources that raise CollectionChanged are followed. Others keep the snapshot
                ' taken above until ItemsSource is set again.
                If TypeOf b.ItemsSource Is INotifyCollectionChanged Then
                    CollectionChangedEventManager.AddHandler(CType(b.ItemsSource, INotifyCollectionChanged), AddressOf b.ItemsSource_CollectionChanged)
                End If
            End If

            ' Each new view starts with only the FilterProperty condition; earlier searches and
            ' filter-row predicates are not carried over.
            If b.listView IsNot Nothing Then
                b.listView.Filter = AddressOf b.IsFilterPropValueValid
            End If


            ' Loads the saved filters for the new item type and raises ItemsSourceChanged.
            b.OnItemsSourceChanged()
        End If

    End Sub

    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnAllowAdminModeChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnAllowAdminModeChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <param name="source">The source.</param>
    ''' <param name="e">DependencyProperty changed event args.</param>
    ''' <remarks></remarks>
    Private Shared Sub OnIsAdminModeOnChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Switching admin mode on or off recomputes dgvResult.IsReadOnly in the instance handler.
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnIsAdminModeOnChanged()
        End If
    End Sub

    ''' <summary>
    ''' Handles change.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub OnVisualStateChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnVisualStateChanged()
        End If

    End Sub

    Private Shared Sub OnFilterPropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        ' The new FilterProperty is resolved against the current items, and the view filter is
        ' reset to it.
        If Not Equals(e.OldValue, e.NewValue) Then
            Dim b As BrowserControl = source
            b.OnFilterPropertyChanged()
        End If

    End Sub

#End Region

#Region "Methods"

#Region "Filter:"

    ''' <summary>
    ''' Open Filter, get Filterinfos and Focus
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FilterOpen()
        ' Works as a toggle driven by grid0's visibility: collapsed means open the panel, any
        ' other state means close it.
        If grid0.Visibility = Visibility.Collapsed Then
            ' Rebuilds only when the cached layout is stale, because rebuilding discards whatever
            ' was typed into the filter controls.
            If Not isFilterGenerated Then
                RefreshPropsLists()
                GenerateFilter()

                ' GenerateFilter leaves the flag False when there are no items or no properties,
                ' and the panel then stays closed.
                If Not isFilterGenerated Then
                    Exit Sub
                End If
            End If

            grid0.Visibility = Visibility.Visible
            sp1.Visibility = Visibility.Visible
            Me.grdBrowserFilters.Visibility = Visibility.Visible

            ' The arrow image shows the next action: up while the panel is open, down while it is
            ' closed.
            Dim bmImage As New BitmapImage()
            bmImage.BeginInit()
            bmImage.UriSource = New Uri("pack://application:,,,/Ixtelix.Windows.Styles.Modern;component/Resources/Symbols/ArrowUp.png")
            bmImage.EndInit()

            Me.imgOpenFilter.Source = bmImage
            Me.imgOpenFilterSmall.Source = bmImage

            ' Child 1 is the first input control, because child 0 is the first property's header
            ' TextBlock.
            If grid0.Children.Count >= 1 Then
                grid0.Children(1).Focus()

            End If
            ' Column widths or order may have changed while the panel was closed, so the header
            ' TextBlocks are bound again to the visible columns.
            ResetBindings()

        Else
            grid0.Visibility = Visibility.Collapsed
            sp1.Visibility = Visibility.Collapsed
            Me.grdBrowserFilters.Visibility = Visibility.Collapsed
            Dim bmImage As New BitmapImage()
            bmImage.BeginInit()
            bmImage.UriSource = New Uri("pack://application:,,,/Ixtelix.Windows.Styles.Modern;component/Resources/Symbols/ArrowDown.png")
            bmImage.EndInit()

            Me.imgOpenFilter.Source = bmImage
            Me.imgOpenFilterSmall.Source = bmImage

            ' OpenFilterCreationSettings also toggles, so calling it while the creation panel is
            ' visible closes that panel together with the filter panel.
            If grdFilterCreation.Visibility = Visibility.Visible Then OpenFilterCreationSettings()

            ' Focus goes back to the search box once the filter row is hidden.
            Me.tbxSearch.Focus()

        End If
    End Sub

    ''' <summary>
    ''' Generate the Filter
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GenerateFilter()
        ' Always starts from an empty grid, so controls from an earlier layout never mix with the
        ' new ones. Anything typed into the old controls is lost.
        grid0.ColumnDefinitions.Clear()
        grid0.Children.Clear()

        isFilterGenerated = False

        If _itemsCollection Is Nothing Then Exit Sub
        If _itemsCollection.Count <= 0 Then Exit Sub

        ' origProps is Nothing when InitProperties has not run with items yet. Calling it here
        ' lets the filter row be built even before the ItemsSource path has filled the lists.
        If origProps Is Nothing Then InitProperties()
        If props Is Nothing Then Exit Sub
        If props.Length <= 0 Then Exit Sub

        ' One auto-width column per property. Each header's width is later bound to the grid
        ' column with the same display index.
        For i As Integer = 0 To props.Count - 1
            Dim columnDefinition As New ColumnDefinition()
            columnDefinition.Width = GridLength.Auto
            grid0.ColumnDefinitions.Add(columnDefinition)
        Next

        ' num is both the grid0 column and the display index used for the header's width binding.
        ' Each branch adds exactly one, so it always equals i.
        Dim num As Integer = 0

        For i As Integer = 0 To props.Count - 1
            ' Layout rule shared with ClearFilter, ApplyFilter, CreateFilterString,
            ' ComplexFilterAnd and ResetBindings. A date or numeric property adds three children:
            ' header, minimum box in row 1, maximum box in row 2. A Boolean adds two (header,
            ' CheckBox), and any other type adds two (header, TextBox). Example: Name (text),
            ' Amount (numeric) and Active (Boolean) give children 0 to 6, with the inputs at 1,
            ' then 3 and 4, then 6.
            If props(i).PropertyType.IsDateType Or props(i).PropertyType.IsNumericType Then
                Dim txt0 As TextBlock = CreateTextBlock(props(i).GetDisplayAttribute.ShortName, num)
                Grid.SetRow(txt0, 0)
                Grid.SetColumn(txt0, num)
                grid0.Children.Add(txt0)

                ' Minimum box. It is disabled unless the property is in filterProps, and a
                ' disabled box stays empty, which ComplexSearch treats as no condition.
                Dim txt1 As TextBox = CreateTextBox(i, Me.IsFilterActive(props(i).Name))
                Grid.SetRow(txt1, 1)
                Grid.SetColumn(txt1, num)
                grid0.Children.Add(txt1)


                ' Maximum box. When it is left empty, ComplexSearch copies the minimum into it,
                ' which turns the range into an exact match.
                Dim txt2 As TextBox = CreateTextBox(i, Me.IsFilterActive(props(i).Name))
                Grid.SetRow(txt2, 2)
                Grid.SetColumn(txt2, num)
                grid0.Children.Add(txt2)

                num = num + 1
            ElseIf props(i).PropertyType.IsBooleanType Then
                Dim txt0 As TextBlock = CreateTextBlock(props(i).GetDisplayAttribute.ShortName, num)
                Grid.SetRow(txt0, 0)
                Grid.SetColumn(txt0, num)
                grid0.Children.Add(txt0)

                ' Starts with IsChecked Nothing, which means the Boolean property is not filtered.
                Dim cbx1 As CheckBox = CreateCheckBox(i, Me.IsFilterActive(props(i).Name))
                Grid.SetRow(cbx1, 1)
                Grid.SetColumn(cbx1, num)
                grid0.Children.Add(cbx1)

                num = num + 1
            Else
                Dim txt As TextBlock = CreateTextBlock(props(i).GetDisplayAttribute.ShortName, num)
                Grid.SetRow(txt, 0)
                Grid.SetColumn(txt, num)
                grid0.Children.Add(txt)

                Dim tbx As TextBox = CreateTextBox(i, Me.IsFilterActive(props(i).Name))
                Grid.SetRow(tbx, 1)
                Grid.SetColumn(tbx, num)
                grid0.Children.Add(tbx)

                num = num + 1
            End If
        Next

        ' Reached only after every property has its controls. FilterOpen relies on this flag to
        ' decide whether the panel may open.
        isFilterGenerated = True

    End Sub

    ''' <summary>
    ''' Clear the Filterbox and SearchText
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClearFilter()
        ' Does nothing without items or properties, because there is then no filter row to reset.
        If _itemsCollection Is Nothing Then Exit Sub
        If _itemsCollection.Count <= 0 Then Exit Sub

        If props Is Nothing Then Exit Sub
        If props.Length <= 0 Then Exit Sub

        ' Clearing the box passes through tbxSearch_TextChanged with the guard set, so SearchText
        ' becomes empty without starting a search.
        tbxSearch.Text = ""
        ' Rebuilds the controls in the current property order before blanking them. The view's
        ' filter is not touched; callers such as FilterLoad apply it afterwards.
        GenerateFilter()

        ' Walks the children with the same strides as GenerateFilter, starting at 1 to skip the
        ' first header: three for date or numeric properties, two for the others.
        Dim num As Integer = 1

        For i As Integer = 0 To props.Count - 1

            If props(i).PropertyType.IsDateType OrElse props(i).PropertyType.IsNumericType Then
                CType(grid0.Children(num), TextBox).Text = ""
                CType(grid0.Children(num + 1), TextBox).Text = ""
                num = num + 3
            ElseIf props(i).PropertyType.IsBooleanType Then
                CType(grid0.Children(num), CheckBox).IsChecked = Nothing
                num = num + 2
            Else
                CType(grid0.Children(num), TextBox).Text = ""
                num = num + 2
            End If
        Next

    End Sub

    ''' <summary>
    ''' Binds a header's width one-way to the ActualWidth of the grid column with the matching
    ''' DisplayIndex, so the filter row stays lined up with the columns while they are resized.
    ''' </summary>
    Private Function CreateBinding(ByVal displayIndex As Integer) As Binding
        Return New Binding() With {.Source = dgvResult.Columns.Where(Function(itm As DataGridColumn) itm.DisplayIndex = displayIndex).FirstOrDefault(),
                                     .Path = New PropertyPath("ActualWidth", {}),
                                     .Mode = BindingMode.OneWay,
                                     .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}
    End Function
    ''' <summary>
    ''' Header label that uses this control's SearchTxbStyle resource and gets its width from
    ''' CreateBinding.
    ''' </summary>
    Private Function CreateTextBlock(ByVal text As String, ByVal displayIndex As Integer) As TextBlock
        Dim txt As TextBlock = New TextBlock With {.Text = text, .Style = Resources("SearchTxbStyle")}


        txt.SetBinding(WidthProperty, CreateBinding(displayIndex))

        Return txt
    End Function
    ''' <summary>
    ''' Named tbx plus the property index, for example tbx2 for props(2). The handlers are attached
    ''' through WeakEventManager, so the text box does not hold a strong reference to this control.
    ''' </summary>
    Private Function CreateTextBox(ByVal number As Integer, ByVal isActive As Boolean) As TextBox
        Dim txb As TextBox = New TextBox With {.Name = "tbx" & number.ToString, .IsEnabled = isActive}
        WeakEventManager(Of TextBox, RoutedEventArgs).AddHandler(txb, "GotFocus", AddressOf tbxGotFocus)
        WeakEventManager(Of TextBox, MouseEventArgs).AddHandler(txb, "GotMouseCapture", AddressOf tbxGotMouseFocus)

        Return txb
    End Function

    ''' <summary>
    ''' Same naming and focus handlers as the text boxes. Both handlers leave CheckBoxes alone,
    ''' because they act only on exact TextBox instances.
    ''' </summary>
    Private Function CreateCheckBox(ByVal number As Integer, ByVal isActive As Boolean) As CheckBox
        Dim cbx As New CheckBox With {.Name = "tbx" & number.ToString, .IsEnabled = isActive, .IsChecked = Nothing, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
        WeakEventManager(Of CheckBox, RoutedEventArgs).AddHandler(cbx, "GotFocus", AddressOf tbxGotFocus)
        WeakEventManager(Of CheckBox, MouseEventArgs).AddHandler(cbx, "GotMouseCapture", AddressOf tbxGotMouseFocus)

        Return cbx
    End Function

    ''' <summary>
    ''' Selects the whole text when the box gets keyboard focus, so typing replaces the old filter
    ''' value. The exact type check skips CheckBoxes and TextBox subclasses.
    ''' </summary>
    Private Sub tbxGotFocus(ByVal sender As Object, ByVal e As EventArgs)
        If sender.GetType Is GetType(TextBox) Then
            CType(sender, TextBox).SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Mouse-capture counterpart of tbxGotFocus, so clicking into a filter box also selects its
    ''' text.
    ''' </summary>
    Private Sub tbxGotMouseFocus(ByVal sender As Object, ByVal e As EventArgs)
        If sender.GetType Is GetType(TextBox) Then
            CType(sender, TextBox).SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Apply Filter to the Sourcelist.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FilterApply()

        ' A view that cannot filter is left unchanged.
        If Not listView.CanFilter Then Exit Sub


        ' ComplexFilterAnd reads the filter controls each time it evaluates an item. Assigning it
        ' makes the view check every item again, combining the filter row with the FilterProperty
        ' condition.
        listView.Filter = AddressOf ComplexFilterAnd

        ' Replacing the view filter drops any search, so the search box is cleared to match. The
        ' TextChanged guard keeps this from running SearchClear.
        tbxSearch.Clear()

        If grid0.Children.Count >= 1 Then

            grid0.Children(1).Focus()

        End If

        ' Selects the grid's current index again after filtering, so keyboard focus lands on a
        ' row.
        If dgvResult.HasItems Then
            SelectRow(dgvResult.SelectedIndex)
        End If
        Dim brwFilter As BrowserFilter = CType(cbFilters.SelectedItem, BrowserFilter)

        ' The label names the saved filter being applied. Index 0 is the blank placeholder and
        ' counts as no filter, and so does having nothing selected.
        If cbFilters.Items.Count > 0 Then

            If Equals(cbFilters.SelectedItem, cbFilters.Items(0)) Or cbFilters.SelectedItem Is Nothing Then

                txtFilterActive.Visibility = Visibility.Collapsed

            Else
                txtFilterActive.Text = "Filter Aktiv: " & brwFilter.DisplayName
                txtFilterActive.Visibility = Visibility.Visible
            End If

        End If
    End Sub
    Private Sub ResetBindings()
        ' num points at the header TextBlocks. It starts at 0 and advances with the same strides
        ' as the layout, for example headers 0, 2 and 5 for a text, a numeric and a Boolean
        ' property.
        Dim num As Integer = 0

        ' Loops over the visible columns in display order and pairs the i-th visible column with
        ' props(i). Columns beyond the number of properties are skipped.
        For i As Integer = 0 To dgvResult.Columns.Where(Function(itm As DataGridColumn) itm.Visibility = Visibility.Visible).OrderBy(Function(itm As DataGridColumn) itm.DisplayIndex).Count() - 1
            If i <= props.Length - 1 Then


                ' Both branches build the same binding; they differ only in how far num moves to
                ' reach the next header.
                If props(i).PropertyType.IsDateType OrElse props(i).PropertyType.IsNumericType Then
                    Dim myBinding As New Binding()
                    myBinding.Source = dgvResult.Columns.Where(Function(itm As DataGridColumn) itm.Visibility = Visibility.Visible).OrderBy(Function(itm As DataGridColumn) itm.DisplayIndex)(i)
                    myBinding.Path = New PropertyPath("ActualWidth")
                    myBinding.Mode = BindingMode.OneWay
                    myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                    CType(grid0.Children(num), TextBlock).SetBinding(TextBlock.WidthProperty, myBinding)
                    num = num + 3
                Else
                    Dim myBinding As New Binding()
                    myBinding.Source = dgvResult.Columns.Where(Function(itm As DataGridColumn) itm.Visibility = Visibility.Visible).OrderBy(Function(itm As DataGridColumn) itm.DisplayIndex)(i)
                    myBinding.Path = New PropertyPath("ActualWidth")
                    myBinding.Mode = BindingMode.OneWay
                    myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                    CType(grid0.Children(num), TextBlock).SetBinding(TextBlock.WidthProperty, myBinding)
                    num = num + 2
                End If
            End If

        Next

    End Sub
    ''' <summary>
    ''' Clear the Filter and show all Rows.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FilterClear()
        ' Without a view there is nothing to clear.
        If listView IsNot Nothing Then

            listView.Filter = Nothing

            ' Blanks the text boxes and resets the check boxes to the undetermined state, the same
            ' state GenerateFilter creates.
            For Each child In grid0.Children

                If child.GetType Is GetType(TextBox) Then
                    CType(child, TextBox).Text = ""
                ElseIf child.GetType Is GetType(CheckBox) Then
                    CType(child, CheckBox).IsChecked = Nothing
                End If

            Next

            ' Restores the FilterProperty condition, so clearing the filter row never shows rows
            ' that condition excludes.
            SetFilterPropertyFilter()
            ' Focus returns to the first filter input, child 1.
            grid0.Children(1).Focus()

        End If
    End Sub

    ''' <summary>
    ''' Checked if the Value is between startValue and endValue
    ''' </summary>
    ''' <param name="startValue">Number to compare with the Lower as Value</param>
    ''' <param name="endValue">Number to compare with the Higher as Value</param>
    ''' <param name="value">The value to check</param>
    ''' <returns>
    ''' True, if value is between startValue and endValue
    ''' not, if value is not between startValue and endValue</returns>
    ''' <remarks></remarks>
    Private Shared Function NumericFilter(ByVal startValue As Double, ByVal endValue As Double, ByVal value As Double) As Boolean
        ' Both bounds are inclusive: 10 to 20 accepts 10, 15 and 20 but not 20.5. If start is
        ' larger than end, no value matches.
        If value >= startValue And value <= endValue Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checked if the Value is between startValue and endValue
    ''' </summary>
    ''' <param name="startValue">Date to compare with the Lower as Value</param>
    ''' <param name="endValue">Date to compare with the Higher as Value</param>
    ''' <param name="value">The value to check</param>
    ''' <returns>
    ''' True, if value is between startValue and endValue
    ''' not, if value is not between startValue and endValue</returns>
    ''' <remarks></remarks>
    Private Shared Function DateFilter(ByVal startValue As Date, ByVal endValue As Date, ByVal value As Date) As Boolean

        ' Inclusive on both ends and compares the full date and time, so an end date parsed
        ' without a time only covers midnight of that day.
        If value >= startValue And value <= endValue Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Checks the value of the property against the filter controls.
    ''' </summary>
    ''' <returns>
    ''' 0 if control is wrong, 1 if is filtered, 2 if it is filtered out.
    ''' </returns>
    ''' <remarks></remarks>
    Private Shared Function ComplexSearch(ByVal ctrl1 As UIElement, ByVal ctrl2 As UIElement, ByVal prp As PropertyInfo, ByVal itm As Object) As Integer
        ' Result codes: 0 means this control sets no usable condition and is skipped, 1 means the
        ' item passes, and 2 means it fails. The order of the branches matters: Boolean is tested
        ' first, then numeric, then date, and any other type is matched as text.
        If ctrl1 Is Nothing Then Throw New ArgumentNullException("ctrl1")
        If prp Is Nothing Then Throw New ArgumentNullException("prp")

        If prp.PropertyType.IsBooleanType Then
            Dim ctrl As CheckBox = TryCast(ctrl1, CheckBox)
            If ctrl Is Nothing Then Return 0

            ' An undetermined CheckBox means the property is not filtered.
            If Not ctrl.IsChecked.HasValue Then Return 0

            ' The property value goes through CBool, so the stored value must be convertible to
            ' Boolean.
            If ctrl.IsChecked.Value = CBool(prp.GetValue(itm)) Then Return 1
            Return 2
        ElseIf prp.PropertyType.IsNumericType Then
            Dim ctrl As TextBox = TryCast(ctrl1, TextBox)
            If ctrl Is Nothing Then Return 0
            ' An empty minimum box means no condition, even when the maximum box holds text.
            If String.IsNullOrWhiteSpace(ctrl.Text) Then Return 0

            Dim ctrl02 As TextBox = TryCast(ctrl2, TextBox)
            If ctrl02 Is Nothing Then Return 0

            ' An empty maximum takes the minimum's text, and that text is written back into the
            ' control. Typing 5 alone therefore filters for exactly 5.
            If String.IsNullOrWhiteSpace(ctrl02.Text) Then
                ctrl02.Text = ctrl.Text
            End If

            Dim startValue As Double
            ' Parsing uses the current culture. Text that does not parse drops the condition
            ' instead of filtering every item out.
            If Not Double.TryParse(ctrl.Text, startValue) Then Return 0

            Dim endValue As Double
            If Not Double.TryParse(ctrl02.Text, endValue) Then Return 0

            ' CDbl converts the property value, so every numeric type is compared as Double.
            Dim val As Double = CDbl(prp.GetValue(itm))

            If NumericFilter(startValue, endValue, val) Then Return 1

            Return 2
        ElseIf prp.PropertyType.IsDateType Then
            Dim ctrl As TextBox = TryCast(ctrl1, TextBox)
            If ctrl Is Nothing Then Return 0
            If String.IsNullOrWhiteSpace(ctrl.Text) Then Return 0

            Dim ctrl02 As TextBox = TryCast(ctrl2, TextBox)
            If ctrl02 Is Nothing Then Return 0

            If String.IsNullOrWhiteSpace(ctrl02.Text) Then
                ctrl02.Text = ctrl.Text
            End If

            Dim startValue As Date
            ' Date parsing also follows the current culture, and text that does not parse disables
            ' the condition.
            If Not Date.TryParse(ctrl.Text, startValue) Then Return 0

            Dim endValue As Date
            If Not Date.TryParse(ctrl02.Text, endValue) Then Return 0

            Dim val As Date = CDate(prp.GetValue(itm))

            If DateFilter(startValue, endValue, val) Then Return 1

            Return 2
        Else
            ' Every other type is matched as text. A Nothing value becomes an empty string, which
            ' never contains a non-empty search text, so such items fail an active text condition.
            Dim ctrl As TextBox = TryCast(ctrl1, TextBox)
            If ctrl Is Nothing Then Return 0
            If String.IsNullOrWhiteSpace(ctrl.Text) Then Return 0

            Dim searchText As String = ctrl.Text
            Dim propValue As Object = prp.GetValue(itm)
            Dim val As String = If(propValue Is Nothing, "", propValue.ToString())


            ' Case-insensitive substring match; for example, box text ell matches the value
            ' Mueller.
            If Contains(val, searchText) Then Return 1
            Return 2
        End If
    End Function


    ''' <summary>
    ''' View predicate set by FilterApply. An item is shown only when it meets the FilterProperty
    ''' condition and every active filter control. It walks props and grid0 together, so the filter
    ''' row must have been generated from the current props.
    ''' </summary>
    Private Function ComplexFilterAnd(item As Object) As Boolean
        If Me.origProps Is Nothing Then InitProperties()
        ' With no properties there is no filter row, and every item is hidden.
        If props Is Nothing Then Return False
        If props.Length <= 0 Then Return False

        ' Starts at 1, the first input after the first header.
        Dim num As Integer = 1

        ' The FilterProperty condition is checked first and hides the item regardless of the
        ' filter row.
        If Not IsFilterPropValueValid(item) Then Return False

        For i As Integer = 0 To props.Count - 1


            Dim p As PropertyInfo = props(i)
            Dim m As Integer

            ' Range properties pass both boxes and skip three children; the others pass one
            ' control and skip two. The stride is added before the result is checked, so a skipped
            ' condition keeps num aligned.
            If p.PropertyType.IsDateType OrElse p.PropertyType.IsNumericType Then
                m = ComplexSearch(grid0.Children(num), grid0.Children(num + 1), p, item)
                num += 3

                ' 0 ignores this control, and 2 rejects the item at once, so later controls are
                ' not evaluated.
                If m = 0 Then Continue For
                If m = 2 Then Return False

            Else
                m = ComplexSearch(grid0.Children(num), Nothing, p, item)

                num += 2
                If m = 0 Then Continue For
                If m = 2 Then Return False
            End If

        Next

        ' Reached when no active control rejected the item, including when every control is empty.
        Return True
    End Function

    ''' <summary>
    ''' Looks up a shown property by name, ignoring case, and returns Nothing when there is none.
    ''' props must already be set.
    ''' </summary>
    Private Function FindProp(name As String) As PropertyInfo
        Return props.Where(Function(itm) String.Equals(itm.Name, name, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()
    End Function

    Private Function IsFilterPropValueValid(item As Object) As Boolean

        ' Every item passes when there is no FilterProperty, when its name did not resolve to a
        ' property of the items, or when the ShowAll box is hidden or checked.
        If FilterProperty Is Nothing Then
            Return True
        End If

        If FilterProperty.PropertyInfo Is Nothing Then
            Return True
        End If

        ' chkShowAll becomes visible only after CheckFilterProperty has resolved the property, and
        ' checking it lifts the condition. Its handlers refresh the view so that this test runs
        ' again.
        If chkShowAll.Visibility <> Visibility.Visible OrElse chkShowAll.IsChecked Then
            Return True
        End If

        Dim prpInfo As PropertyInfo = FilterProperty.PropertyInfo

        Try
            If prpInfo IsNot Nothing Then
                ' The configured value is converted to the property's type and then compared with
                ' Object.Equals, so the boxed values must match in both type and value. For
                ' example, a value of 5 given as text for an Integer property matches items whose
                ' property is 5.
                Return Equals(prpInfo.GetValue(item), CTypeDynamic(FilterProperty.Value, prpInfo.PropertyType))
            End If
        Catch ex As Exception
            ' A value that cannot be converted is written to the console and rethrown as
            ' InvalidOperationException, with the original error as the inner exception, so the
            ' failure surfaces from the view's filtering.
            Dim msg = $"Failed to convert the value '{FilterProperty.Value}' to type '{If(prpInfo IsNot Nothing, prpInfo.PropertyType.Name, "Unknown")}' for property '{FilterProperty.PropertyName}'. Error PropertyName: {ex.Message}"
            Console.WriteLine(msg)
            Throw New InvalidOperationException(msg, ex)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Create the BrowseFilter to the user by the FilterString and add it to the FilterList and Database
    ''' </summary>
    ''' <returns> 
    ''' If it was successfully or not.
    ''' </returns>
    ''' <remarks></remarks>
    Private Function CreateBrowseFilter() As Boolean

        ' Needs items, properties and data-row items, because storage goes through the data set of
        ' the first item. Lists of other objects cannot save filters.
        If _itemsCollection Is Nothing Then Return False
        If _itemsCollection.Count <= 0 Then Return False

        If props Is Nothing Then Return False
        If props.Length <= 0 Then Return False

        If Not TypeOf _itemsCollection(0) Is IDataRowObject Then Return False

        ' The name is checked first, and an error box is shown when it is missing.
        If String.IsNullOrWhiteSpace(tbxFiltername.Text) Then
            MessageBox.Show(UiStrings.MsgNameForNewFilterMissing, UiStrings.TitleFilterCreationError, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        ' The stored filter captures the current values in the filter row, not the predicate the
        ' view currently applies.
        Dim filterString As String = CreateFilterString()
        ' Filters are keyed by the full type name of the first item, which LoadBrowserFilterList
        ' uses to load them again.
        Dim prpName As String = _itemsCollection(0).GetType.FullName()
        Dim userName As String = ""

        ' With the current-user option the filter belongs to UserLogin. Otherwise the login stays
        ' empty, and the filter is loaded through the same empty-login query as the other shared
        ' filters.
        If Me.rbCurrentUser.IsChecked Then
            userName = UserLogin
        End If

        If String.IsNullOrWhiteSpace(filterString) Then
            MessageBox.Show(UIHelper.GetWindow(Me), UiStrings.MsgAddAtLeastOneFilterParm, UiStrings.TitleFilterCreationError, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        ' A new Guid keys the filter. The current search text is stored as well, and IsDefault
        ' starts False.
        Dim newBrowserFilter As New BrowserFilter With {.Key = Guid.NewGuid(), .FilterName = tbxFiltername.Text, .BrowserObject = prpName, .SearchString = tbxSearch.Text, .FilterString = filterString, .IsDefault = False, .Userlogin = userName}

        Dim dbset As BaseDataSet = CType(_itemsCollection(0), IDataRowObject).DataSet()
        Dim dbFilterMigHelper As New DBFilterMigHelper(dbset.ProviderName, dbset.ConnectionString)

        ' The local list and the selection change only when the database add reports success.
        ' Selecting the new entry updates chkDefault through cbFilters_SelectionChanged.
        If dbFilterMigHelper.Add(newBrowserFilter) Then
            Me.filterList.Add(newBrowserFilter)
            Me.cbFilters.SelectedItem = newBrowserFilter
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Makes FilterString for the BrowseFilter from the FilterBox.
    ''' </summary>
    ''' <returns>
    ''' The filterString.
    ''' </returns>
    ''' <remarks></remarks>
    Private Function CreateFilterString() As String

        If _itemsCollection Is Nothing Then Return ""
        If _itemsCollection.Count <= 0 Then Return ""

        If props Is Nothing Then Return ""
        If props.Length <= 0 Then Return ""

        Dim filterString As String = ""
        ' Same child walk as ComplexFilterAnd, starting at the first input.
        Dim num As Integer = 1

        For i As Integer = 0 To props.Count - 1


            Dim propName As String = props(i).Name

            If props(i).PropertyType.IsDateType OrElse props(i).PropertyType.IsNumericType Then

                Dim propStart As String = CType(grid0.Children(num), TextBox).Text
                Dim propEnd As String = CType(grid0.Children(num + 1), TextBox).Text

                ' Range bounds get (MIN) and (MAX) suffixes, and each bound is written only when
                ' its box has text.
                If propStart <> "" Then filterString += $"{propName}(MIN)={propStart}{filterDelimiter}"
                If propEnd <> "" Then filterString += $"{propName}(MAX)={propEnd}{filterDelimiter}"

                num = num + 3

            ElseIf props(i).PropertyType.IsBooleanType Then
                Dim isChecked As Boolean? = CType(grid0.Children(num), CheckBox).IsChecked
                ' An undetermined CheckBox writes nothing. Otherwise Nullable ToString writes True
                ' or False, which ApplyFilter reads back with Boolean.Parse.
                If isChecked.HasValue Then filterString += $"{propName}={isChecked.ToString}{filterDelimiter}"
                num = num + 2

            Else
                ' Other properties store the box text exactly as typed.
                Dim propString As String = CType(grid0.Children(num), TextBox).Text

                If propString <> "" Then filterString += $"{propName}={propString}{filterDelimiter}"
                num = num + 2
            End If

        Next

        ' Drops the delimiter after the last pair: Name=abc<;>Amount(MIN)=10<;> becomes
        ' Name=abc<;>Amount(MIN)=10. An empty result tells CreateBrowseFilter that no condition
        ' was entered.
        If Not String.IsNullOrWhiteSpace(filterString) Then
            filterString = filterString.Substring(0, filterString.Count - filterDelimiter.Count)
        End If

        Return filterString

    End Function

    ''' <summary>
    ''' Loads the List from the Database and put it in the FilterList
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadBrowserFilterList()

        ' Without items or properties, filterList is left as it was.
        If _itemsCollection Is Nothing Then Return
        If _itemsCollection.Count <= 0 Then Return
        If props Is Nothing Then Return
        If props.Length <= 0 Then Return

        ' Resets the list to a single blank BrowserFilter at index 0. If the items are not data
        ' rows, that placeholder stays the only entry.
        Me.filterList.Clear()
        filterList.Add(New BrowserFilter())

        If Not TypeOf _itemsCollection(0) Is IDataRowObject Then Return

        Dim dbset As BaseDataSet = CType(_itemsCollection(0), IDataRowObject).DataSet()
        Dim dbFilterMigHelper As New DBFilterMigHelper(dbset.ProviderName, dbset.ConnectionString)

        ' Same key as in CreateBrowseFilter: the full type name of the first item.
        Dim prpName As String = _itemsCollection(0).GetType.FullName()

        ' The user's own filters come first, followed by those saved without a login. A blank
        ' UserLogin loads only the latter.
        If Not String.IsNullOrWhiteSpace(UserLogin) Then

            Dim filterListUser As List(Of BrowserFilter) = dbFilterMigHelper.GetBrowserFilters(prpName, Me.UserLogin)

            For Each userFilter In filterListUser
                filterList.Add(userFilter)
            Next
        End If

        Dim filterListDefault As List(Of BrowserFilter) = dbFilterMigHelper.GetBrowserFilters(prpName, "")

        For Each defaultFilter In filterListDefault
            filterList.Add(defaultFilter)
        Next

    End Sub

    ''' <summary>
    ''' Returns a dictionary of the filterstring delivered.
    ''' </summary>
    ''' <returns>
    ''' Dictionary of filterstring.
    ''' </returns>
    ''' <remarks></remarks>
    Private Function ParseFilterString(filterString As String) As Dictionary(Of String, String)
        ' Inverse of CreateFilterString: Amount(MIN)=10<;>Active=True gives the keys Amount(MIN)
        ' and Active with the values 10 and True.
        Dim result As New Dictionary(Of String, String)

        For Each couple In filterString.Split(New String() {filterDelimiter}, StringSplitOptions.None)

            ' Splits at the first equals sign only, so a value that itself contains one is kept
            ' whole.
            Dim x As Integer = couple.IndexOf("=")
            Dim key As String = couple.Substring(0, x)
            Dim value As String = couple.Substring(x + 1)
            ' Dictionary.Add throws for a repeated key. Strings built by CreateFilterString
            ' contain each key at most once.
            result.Add(key, value)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Loads the Filter for the user.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FilterLoad()

        If cbFilters.Items.Count <= 0 Then Exit Sub

        ' The filter row and the search box are reset before any other check, so a selection that
        ' passes no further check leaves them empty.
        ClearFilter()

        If cbFilters.SelectedItem Is Nothing Then Exit Sub
        If CType(cbFilters.SelectedItem, BrowserFilter).Key = Guid.Empty Then Exit Sub

        Dim brwFilter As BrowserFilter = CType(cbFilters.SelectedItem, BrowserFilter)

        ' The saved search text is put back into the box. Because of the TextChanged guard, no
        ' search runs here.
        tbxSearch.Text = brwFilter.SearchString

        If String.IsNullOrWhiteSpace(brwFilter.FilterString) Then Exit Sub

        ' Only fills the controls; callers follow with FilterApply to put the predicate on the
        ' view.
        Dim couples As Dictionary(Of String, String) = ParseFilterString(brwFilter.FilterString)

        ApplyFilter(couples)

    End Sub

    ''' <summary>
    ''' Deletes the selected saved filter from the database after the user confirms. It returns
    ''' early when nothing is selected or the items are not data rows.
    ''' </summary>
    Private Sub FilterDelete()

        If _itemsCollection Is Nothing Then Exit Sub
        If _itemsCollection.Count <= 0 Then Exit Sub
        If props Is Nothing Then Exit Sub
        If props.Length <= 0 Then Exit Sub

        If cbFilters.SelectedItem Is Nothing Then Exit Sub
        If CType(cbFilters.SelectedItem, BrowserFilter).Key = Guid.Empty Then Exit Sub

        If Not TypeOf _itemsCollection(0) Is IDataRowObject Then Exit Sub

        Dim res = MessageBox.Show(UiStrings.MsgDeleteFilter, UiStrings.TitleDeleteFilter, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
        If res <> MessageBoxResult.Yes Then Exit Sub

        Dim dbset As BaseDataSet = CType(_itemsCollection(0), IDataRowObject).DataSet()
        Dim dbFilterMigHelper As New DBFilterMigHelper(dbset.ProviderName, dbset.ConnectionString)

        ' The local entry is removed only when the database delete succeeds, and the entry at
        ' index 0 is selected afterwards.
        If dbFilterMigHelper.DeleteFilter(CType(cbFilters.SelectedItem, BrowserFilter)) Then
            filterList.Remove(CType(cbFilters.SelectedItem, BrowserFilter))


            If filterList.Count > 0 Then
                cbFilters.SelectedItem = filterList(0)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Filter per Dictionary Couples on the Grid
    ''' </summary>
    ''' <param name="couples">Dictionary for the Filter.</param>
    ''' <remarks></remarks>
    Private Sub ApplyFilter(couples As Dictionary(Of String, String))
        If _itemsCollection Is Nothing Then Exit Sub
        If _itemsCollection.Count <= 0 Then Exit Sub
        If props Is Nothing Then Exit Sub
        If props.Length <= 0 Then Exit Sub

        ' Writes each control from the dictionary and blanks those without an entry, walking the
        ' same child layout as GenerateFilter from index 1.
        Dim num As Integer = 1

        For i As Integer = 0 To props.Count - 1
            Dim propName As String = props(i).Name

            If props(i).PropertyType.IsDateType OrElse props(i).PropertyType.IsNumericType Then

                ' Range keys carry the suffixes written by CreateFilterString; for example,
                ' Amount(MIN) fills the minimum box.
                If couples.ContainsKey(propName & "(MIN)") Then CType(grid0.Children(num), TextBox).Text = couples(propName & "(MIN)") Else CType(grid0.Children(num), TextBox).Text = ""
                If couples.ContainsKey(propName & "(MAX)") Then CType(grid0.Children(num + 1), TextBox).Text = couples(propName & "(MAX)") Else CType(grid0.Children(num + 1), TextBox).Text = ""

                num = num + 3
            ElseIf props(i).PropertyType.IsBooleanType Then

                ' Boolean.Parse accepts the True and False texts written by CreateFilterString;
                ' any other text throws FormatException.
                If couples.ContainsKey(propName) Then CType(grid0.Children(num), CheckBox).IsChecked = Boolean.Parse(couples(propName)) Else CType(grid0.Children(num), CheckBox).IsChecked = Nothing

                num = num + 2
            Else
                If couples.ContainsKey(propName) Then CType(grid0.Children(num), TextBox).Text = couples(propName) Else CType(grid0.Children(num), TextBox).Text = ""

                num = num + 2
            End If

        Next
    End Sub

    ''' <summary>
    ''' Resets the creation form to an empty name with the current-user option checked.
    ''' </summary>
    Private Sub ClearCreationFields()
        tbxFiltername.Clear()
        rbCurrentUser.IsChecked = True
    End Sub

    Private Sub OpenFilterCreationSettings()
        ' Toggles the creation panel; the button that opens it stays disabled while it is open.
        If grdFilterCreation.Visibility = Visibility.Collapsed Then
            grdFilterCreation.Visibility = Visibility.Visible
            ClearCreationFields()
            btnOpenFilterCreation.IsEnabled = False
            tbxFiltername.Focus()
            ' When a filter is on the view and a saved filter is selected, that filter's name is
            ' filled in, so saving again offers the same name.
            If listView.Filter IsNot Nothing AndAlso cbFilters.SelectedItem IsNot Nothing AndAlso CType(cbFilters.SelectedItem, BrowserFilter).Key <> Guid.Empty Then
                tbxFiltername.Text = CType(cbFilters.SelectedItem, BrowserFilter).FilterName
            End If
        Else
            grdFilterCreation.Visibility = Visibility.Collapsed
            btnOpenFilterCreation.IsEnabled = True
            cbFilters.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Apply the Search
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SearchApply()

        ' An empty search falls back. With the default box checked, the selected saved filter is
        ' loaded and applied again; otherwise only the FilterProperty condition remains.
        If String.IsNullOrWhiteSpace(tbxSearch.Text) Then

            If chkDefault.IsChecked Then
                UIHelper.SetWaitCursor()
                FilterLoad()
                FilterApply()
                UIHelper.RemoveWaitCursor()
            Else
                SetFilterPropertyFilter()
            End If

            If dgvResult.HasItems Then
                SelectRow(dgvResult.SelectedIndex)
            End If

            Exit Sub
        End If

        If Me.origProps Is Nothing Then InitProperties()

        If props Is Nothing OrElse props.Length <= 0 Then Exit Sub

        ' Search reads tbxSearch.Text each time it evaluates an item, not the text at this moment.
        Dim searchPredicate As New Predicate(Of Object)(Function(item) Search(item))

        ' With the default box checked, the search narrows the existing filter: the new predicate
        ' requires both the old one and the search. When the view has no filter, its filter is
        ' left as it is.
        If chkDefault.IsChecked Then
            Dim currentFilter As Predicate(Of Object) = listView.Filter
            If currentFilter IsNot Nothing Then
                listView.Filter = Function(item) currentFilter.Invoke(item) AndAlso searchPredicate.Invoke(item)
            End If
        Else
            'Clear all existing filter, because searchtext gets cleared!!!
            listView.Filter = searchPredicate
        End If

        ' When rows remain, the current row is selected and the method ends. With no rows left, a
        ' search whose text did not come from typing in the focused box is cleared again.
        If dgvResult.HasItems Then SelectRow(dgvResult.SelectedIndex) : Exit Sub
        If Not textChanged Then SearchClear()
    End Sub

    ''' <summary>
    ''' Matches when the FilterProperty condition holds and the text of any searchable property
    ''' contains the search text, ignoring case. Empty or Nothing values are skipped. For example,
    ''' ber matches an item whose Name is Berlin, even if no other property matches.
    ''' </summary>
    Private Function Search(obj As Object) As Boolean

        If Not IsFilterPropValueValid(obj) Then Return False

        For j As Integer = 0 To searchableProps.Count - 1
            Dim propValue As String = searchableProps(j).GetValue(obj)?.ToString()

            If Not String.IsNullOrWhiteSpace(propValue) Then
                If Contains(propValue, tbxSearch.Text) Then Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' To check whether the <paramref name="txt"/> contains the value <paramref name="val"/>. The search ignores the case.
    ''' </summary>
    ''' <returns>True, if Value is contained in txt; else false</returns>
    ''' <remarks></remarks>
    Private Shared Function Contains(txt As String, val As String) As Boolean
        ' An empty search value never matches. Callers always pass a txt that is not Nothing.
        If val = "" Then Return False
        ' Ignore-case comparison with the invariant culture, searching from position 0.
        If txt.IndexOf(val, 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Clear the SearchText and there is no search or filter on the Grid.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SearchClear()
        If listView Is Nothing Then Exit Sub

        ' Clearing the search restores the saved default filter when the default box is checked;
        ' otherwise it removes the view filter.
        If chkDefault.IsChecked Then
            UIHelper.SetWaitCursor()
            FilterLoad()
            FilterApply()
            UIHelper.RemoveWaitCursor()
        Else : listView.Filter = Nothing
        End If

        ' Clearing the box raises TextChanged with the guard set, so SearchText becomes empty
        ' without calling SearchClear again.
        tbxSearch.Clear()
        tbxSearch.Focus()
        ' Runs last and replaces the view filter with the FilterProperty condition, or with no
        ' filter when FilterProperty is Nothing.
        SetFilterPropertyFilter()
    End Sub
#End Region

#Region "FilterHelper"

    ''' <summary>
    ''' Intialize the <see cref="BrowserControl"/>. Set the original properties. Execute after set <see cref="ItemsSource"/>
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitProperties()
        If _itemsCollection Is Nothing Then Exit Sub
        If _itemsCollection.Count <= 0 Then Exit Sub

        ' Resolves FilterProperty first, so its filter is on the view before the property lists
        ' are built.
        CheckFilterProperty()

        ' The first item's runtime type decides the columns for the whole list;
        ' GetPropertiesForGrid supplies the candidate properties.
        origProps = _itemsCollection(0).GetType().GetPropertiesForGrid().ToList()
        RefreshPropsLists()
    End Sub

    ''' <summary>
    ''' Refresh the Property list for filtering and other stuff
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshPropsLists()
        If origProps Is Nothing Then Exit Sub

        ' props is rebuilt from origProps each time, so the reordering below always starts from
        ' the original order.
        props = origProps.ToArray()

        ' DgHelper.ReOrderProps receives the grid together with the array. All code that walks
        ' grid0 uses props in the resulting order.
        DgHelper.ReOrderProps(dgvResult, props)

        Me.filterProps = props.Where(Function(prp As PropertyInfo) prp.GetDisplayAutoGenerateFilter()).ToList()
        Me.searchableProps = props.Where(Function(prp As PropertyInfo) prp.GetIsSearchable()).ToList()

    End Sub

    ''' <summary>
    ''' Checks if the property is in the filter
    ''' </summary>
    ''' <param name="prpName">Name of property</param>
    ''' <returns>True, if it is in the filter; else false</returns>
    ''' <remarks></remarks>
    Private Function IsFilterActive(ByVal prpName As String) As Boolean

        ' May initialise the property lists on first use, and returns False when there are no
        ' properties. Names are matched ignoring case.
        If origProps Is Nothing Then InitProperties()
        If props Is Nothing OrElse props.Length <= 0 Then Return False

        Dim prp As PropertyInfo = Me.filterProps.Find(Function(itm As PropertyInfo) If(String.Equals(itm.Name, prpName, StringComparison.InvariantCultureIgnoreCase), True, False))

        If prp Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Gets the value of the property.
    ''' </summary>
    ''' <param name="obj">Source instance.</param>
    ''' <param name="properyName">Name of property.</param>
    ''' <returns>
    ''' The property value.
    ''' </returns>
    ''' <remarks></remarks>
    Private Function GetPropValue(obj As Object, properyName As String) As Object
        ' Reads the named property through TypeDescriptor, ignoring case, so id finds Id. Returns
        ' Nothing for a blank name, a Nothing object or a name that is not found.
        If Not String.IsNullOrWhiteSpace(properyName) AndAlso obj IsNot Nothing Then
            Dim pd As PropertyDescriptor = TypeDescriptor.GetProperties(obj).Find(properyName, True)
            If pd IsNot Nothing Then
                Return pd.GetValue(obj)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' To focus the datagrid.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridFocus()
        ' Focuses the control itself first, then the grid inside it.
        Me.Focus()
        dgvResult.Focus()
    End Sub

    ''' <summary>
    ''' Selects the row after searching, clearing etc... 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SelectRow(index As Integer)
        ' Moves keyboard focus to the row at index and then to its first cell. When GetRow returns
        ' Nothing, focus goes to the search box instead.
        SetGridFocus()
        dgvResult.Focus()

        Dim row As DataGridRow = dgvResult.GetRow(index)

        If row IsNot Nothing Then

            'Focus the row
            row.Focus()

            ' make row into a FocusScope
            FocusManager.SetIsFocusScope(row, True)
            ' Explicitly keep focus of the row (so that it does not bubble up)
            FocusManager.SetFocusedElement(row, row)

            ' Move focus to the first cell
            row.MoveFocus(New TraversalRequest(FocusNavigationDirection.Down))
            ' Move focus back to the row
            row.MoveFocus(New TraversalRequest(FocusNavigationDirection.Up))

            ' The first cell gets focus last, so keyboard navigation starts inside the row.
            Dim dc As DataGridCell = GetCell(index, 0)

            If dc IsNot Nothing Then
                ' Give the cell focus
                dc.Focus()
            End If

        Else
            tbxSearch.Focus()

        End If

    End Sub

    ''' <summary>
    ''' Gets the <see cref="DataGridCell"/>  by row and column. You can call it right after ItemsSource has been set. It updates the UI and returns not null.
    ''' </summary>
    ''' <param name="row">The row.</param>
    ''' <param name="column">The column.</param>
    ''' <returns>The <see cref="DataGridCell"/></returns>
    Public Function GetCell(row As Integer, column As Integer) As DataGridCell
        ' Delegates to dgvResult.GetCell and returns Nothing when there is no grid.
        If dgvResult Is Nothing Then Return Nothing
        Return dgvResult.GetCell(row, column)
    End Function

#End Region

#Region "Handler"

    ''' <summary>
    ''' The Handler for CollectionChanged of the Source Collection
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ItemsSource_CollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        ' Move notifications are not in the case list and leave the snapshot as it is.
        Select Case e.Action

            Case NotifyCollectionChangedAction.Add, NotifyCollectionChangedAction.Remove, NotifyCollectionChangedAction.Replace, NotifyCollectionChangedAction.Reset
                ' The selection is captured before the rebuild so that it can be restored
                ' afterwards.
                Dim selIndex As Integer = dgvResult.SelectedIndex
                Dim selItm As Object = dgvResult.SelectedItem
                ' The current filter is carried over to the rebuilt view.
                Dim currentFilter As Predicate(Of Object) = If(listView IsNot Nothing, listView.Filter, Nothing)

                ' Rebuilds the snapshot from the live source and creates a new view that keeps the
                ' previous predicate.
                Me._itemsCollection = Me.ItemsSource.Cast(Of Object)().ToList()
                Me.sourceList.Source = Me._itemsCollection
                listView = sourceList.View
                listView.Filter = currentFilter
                dgvResult.ItemsSource = listView

                ' After an add, the last row of the snapshot is selected. With AllowEditable, its
                ' first cell gets focus and editing starts, so the new item can be filled in at
                ' once.
                If e.Action = NotifyCollectionChangedAction.Add Then
                    dgvResult.SelectedIndex = _itemsCollection.Count - 1

                    If AllowEditable Then
                        Dim dgc As DataGridCell = GetCell(dgvResult.SelectedIndex, 0)

                        If dgc IsNot Nothing Then
                            dgc.Focus()
                        End If

                        dgvResult.BeginEdit()
                    End If
                Else
                    ' For the other changes, an active search is applied again, and then the
                    ' previously selected item is selected and focused again.
                    If Not String.IsNullOrWhiteSpace(tbxSearch.Text) Then
                        SearchApply()
                    End If

                    dgvResult.SelectedItem = selItm

                    If dgvResult.HasItems Then
                        SelectRow(dgvResult.SelectedIndex)
                    End If

                End If


                ' Keeps the selected row visible after the rebuild.
                If dgvResult.SelectedItem IsNot Nothing Then
                    dgvResult.ScrollIntoView(dgvResult.SelectedItem)
                End If

                ' When the list has become empty, the open filter panel is closed; FilterOpen
                ' toggles, and grid0 is visible at this point.
                If Me._itemsCollection Is Nothing OrElse Me._itemsCollection.Count = 0 Then
                    If Me.grid0.Visibility = Visibility.Visible Then
                        Me.FilterOpen()
                    End If
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Replaces whatever filter the view has. With no FilterProperty it removes the filter;
    ''' otherwise it keeps only the FilterProperty condition and drops search and filter-row
    ''' predicates.
    ''' </summary>
    Private Sub SetFilterPropertyFilter()
        If FilterProperty Is Nothing Then
            If listView IsNot Nothing Then listView.Filter = Nothing
        Else
            If listView IsNot Nothing Then
                listView.Filter = Nothing
                listView.Filter = Function(itm As Object) IsFilterPropValueValid(itm)
            End If
        End If
    End Sub

#Region "DgvResultHandler"


#Region "Private Methods"

    Private Sub CheckFilterProperty()
        ' Both parts start hidden and are shown only when the property name resolves. A hidden
        ' chkShowAll also makes IsFilterPropValueValid let every item through.
        chkShowAll.Visibility = Visibility.Collapsed
        txtFilterPropertyActive.Visibility = Visibility.Collapsed

        If _itemsCollection Is Nothing Then Exit Sub
        If _itemsCollection.Count <= 0 Then Exit Sub

        ' All public properties of the first item's type are searched, not only those shown in the
        ' grid, so FilterProperty may name a property without a column.
        Dim tmpProps() = _itemsCollection(0).GetType().GetProperties()

        If tmpProps Is Nothing Then Exit Sub
        If FilterProperty Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(FilterProperty.PropertyName) Then Exit Sub

        ' Name match ignoring case. The resolved PropertyInfo is stored on the FilterProperty
        ' object itself.
        FilterProperty.PropertyInfo = tmpProps.Where(Function(itm As PropertyInfo) String.Equals(itm.Name, FilterProperty.PropertyName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()

        If FilterProperty.PropertyInfo Is Nothing Then Exit Sub

        chkShowAll.Visibility = Visibility.Visible
        txtFilterPropertyActive.Visibility = Visibility.Visible

        txtFilterPropertyActive.Text = FilterProperty.FilterMsg

        ' Finally puts the FilterProperty-only predicate on the view.
        SetFilterPropertyFilter()
    End Sub

#End Region

    ''' <summary>
    ''' Once the grid exists, its columns are known, so the property order and the filter row are
    ''' rebuilt here and the first item is selected.
    ''' </summary>
    Private Sub dgvResult_Loaded(sender As Object, e As RoutedEventArgs) Handles dgvResult.Loaded
        RefreshPropsLists()
        GenerateFilter()

        dgvResult.UnselectAll()
        If _itemsCollection IsNot Nothing AndAlso _itemsCollection.Count <> 0 Then
            ' Selects the first item of ItemsSource. Setting it on the grid raises
            ' SelectionChanged, which copies it into this control's SelectedItem.
            dgvResult.SelectedItem = ItemsSource.Cast(Of Object)()(0)
        End If

        'Fix: Save edited item on close and exit on ESC pressed in Edit-Mode.
        If UIHelper.GetWindow(Me) IsNot Nothing Then
            ' Through the weak subscription, the window does not keep this control alive by way of
            ' the handler.
            WeakEventManager(Of System.Windows.Window, System.ComponentModel.CancelEventArgs).AddHandler(UIHelper.GetWindow(Me), "Closing", AddressOf Window_Closing)
        End If

        ' With the default box checked, the saved default filter is applied as soon as the grid is
        ' ready.
        If chkDefault.IsChecked Then
            UIHelper.SetWaitCursor()
            FilterLoad()
            FilterApply()
            UIHelper.RemoveWaitCursor()
            tbxSearch.Focus()
        End If

    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' When editing is allowed, a pending row edit is committed when the window closes, but
        ' only if the selected item reports an empty IDataErrorInfo error. Items without
        ' IDataErrorInfo are not committed.
        If AllowEditable Then

            Dim idei As IDataErrorInfo = TryCast(SelectedItem, IDataErrorInfo)

            If idei IsNot Nothing Then
                If String.IsNullOrWhiteSpace(idei.Error) Then
                    dgvResult.CommitEdit(DataGridEditingUnit.Row, True)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Handles the PreviewLostKeyboardFocus event of the dgvResult control. Avoids losing the focus if the object is in error, in conjunction with dgvResult_SelectionChanged
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="KeyboardFocusChangedEventArgs" /> instance containing the event data.</param>
    Private Sub dgvResult_PreviewLostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles dgvResult.PreviewLostKeyboardFocus
        ' Focus may leave a new item that has errors. For any other data row with an error
        ' message, focus is sent back to where it was and the focus change is marked handled.
        Dim idea As DataRowObject = TryCast(SelectedItem, DataRowObject)

        If idea IsNot Nothing Then
            If idea.IsNew AndAlso idea.HasErrors Then
                Return
            End If

            If Not String.IsNullOrWhiteSpace(idea.Error) Then
                e.OldFocus.Focus()
                e.Handled = True
            End If
        End If
    End Sub


    Private Sub dgvResult_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgvResult.SelectionChanged
        ' SelectionChanged bubbles up from selectors inside cells, such as combo boxes, so only
        ' the grid's own events are mirrored.
        If e.Source IsNot dgvResult Then Return

        'Needed to get BrowserControl.SelectionChanged
        SelectedItems = Nothing 'set it to Nothing to throw the changing event, if it is still the same reference
        SelectedItems = dgvResult.SelectedItems
        ' Setting SelectedItem runs OnSelectedItemChanged, which writes the same item back to the
        ' grid; because the value is unchanged, the round trip ends there.
        SelectedItem = dgvResult.SelectedItem
    End Sub

    Private Sub dgvResult_ColumnDisplayIndexChanged(sender As Object, e As DataGridColumnEventArgs) Handles dgvResult.ColumnDisplayIndexChanged
        ' Reordering before the grid is loaded is ignored, since dgvResult_Loaded builds the
        ' filter row anyway. Afterwards the flag makes FilterOpen rebuild the row in the new
        ' column order.
        If Me.dgvResult.IsLoaded Then
            isFilterGenerated = False
        End If
    End Sub

    Private Sub dgvResult_DgManagerWindowClosed(sender As Object, e As RoutedEventArgs) Handles dgvResult.DgManagerWindowClosed
        ' After the grid's manager window closes, the filter row is marked for rebuilding on the
        ' next FilterOpen.
        isFilterGenerated = False
    End Sub

    Private Sub Row_KeyDown(sender As Object, e As KeyEventArgs)
        ' Only key presses raised by the grid itself count.
        If e.Source IsNot dgvResult Then Return

        If e.Key = Key.Enter Then
            ' In read-only mode, Enter is marked handled so the grid does not act on it.
            ' RowEnterPressed is raised either way.
            If Not AllowEditable Then e.Handled = True
            OnRowEnterPressed()
        End If
    End Sub

    Private Sub Row_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' Double clicks on headers or other elements that are not rows raise nothing.
        If TypeOf e.Source Is DataGridRow Then OnRowDoubleClick()
    End Sub

    Private Sub BeginEditCell(ByVal sender As Object, ByVal e As DataGridPreparingCellForEditEventArgs) Handles dgvResult.PreparingCellForEdit
        ' Editing a text cell starts with all its text selected, so typing replaces the value.
        If TypeOf e.EditingElement Is TextBox Then
            CType(e.EditingElement, TextBox).SelectAll()
        End If
    End Sub

#End Region

#Region "Button-Events"

#Region "Filter"


    ''' <summary>
    ''' The button handlers below wrap each action in the wait cursor and delegate to the method of
    ''' the same name.
    ''' </summary>
    Private Sub OpenFilter_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIHelper.SetWaitCursor()
        FilterOpen()
        UIHelper.RemoveWaitCursor()
    End Sub

    Private Sub FilterApply_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIHelper.SetWaitCursor()
        FilterApply()
        UIHelper.RemoveWaitCursor()
    End Sub

    ''' <summary>
    ''' The creation panel closes only after the filter has been saved. On failure it stays open
    ''' with the entered name.
    ''' </summary>
    Private Sub FilterSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim isOk As Boolean

        UIHelper.SetWaitCursor()
        isOk = CreateBrowseFilter()

        If isOk Then OpenFilterCreationSettings()
        UIHelper.RemoveWaitCursor()
    End Sub

    Private Sub CancelFilterCreation_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIHelper.SetWaitCursor()
        OpenFilterCreationSettings()
        UIHelper.RemoveWaitCursor()
    End Sub

    Private Sub FilterClear_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIHelper.SetWaitCursor()
        FilterClear()
        UIHelper.RemoveWaitCursor()
    End Sub

    ''' <summary>
    ''' Loading a saved filter only fills the controls, so FilterApply follows to put it on the
    ''' view.
    ''' </summary>
    Private Sub FilterLoad_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIHelper.SetWaitCursor()
        FilterLoad()
        FilterApply()
        UIHelper.RemoveWaitCursor()
    End Sub

    Private Sub DeleteFilter_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIHelper.SetWaitCursor()
        FilterDelete()
        UIHelper.RemoveWaitCursor()
    End Sub

    Private Sub OpenFilterCreation_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIHelper.SetWaitCursor()
        OpenFilterCreationSettings()
        UIHelper.RemoveWaitCursor()
    End Sub

#End Region

#Region "Search"


    Private Sub SearchApply_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIHelper.SetWaitCursor()
        SearchApply()
        UIHelper.RemoveWaitCursor()
    End Sub


    Private Sub SearchClear_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIHelper.SetWaitCursor()
        SearchClear()
        UIHelper.RemoveWaitCursor()
    End Sub

#End Region

#End Region

#Region "KeyDownHandler"

    ''' <summary>
    ''' In Searchtextbox: if you Press Enter, SearchApply, Escape SearchClear, Next open and focus the filter of the grid
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SearchKeyDownHandler(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Only key presses coming from tbxSearch itself are handled; the name check repeats that
        ' test.
        If e.Source IsNot tbxSearch Then Exit Sub

        Dim tbx As TextBox = TryCast(e.Source, TextBox)
        If tbx Is Nothing OrElse tbx.Name <> tbxSearch.Name Then Exit Sub

        UIHelper.SetWaitCursor()

        If e.Key = Key.Enter Then
            e.Handled = True
            SearchApply()
        ElseIf e.Key = Key.Escape Then
            ' Escape on an empty box is left unhandled, so it can reach other handlers.
            If Not String.IsNullOrWhiteSpace(tbxSearch.Text) Then
                e.Handled = True
                SearchClear()
            End If
        ElseIf e.Key = Key.PageDown Then
            e.Handled = True
            ' PageDown opens the filter panel, but only while the open-filter image is enabled.
            ' Because FilterOpen toggles, a panel that is already open is closed instead.
            If imgOpenFilter.IsEnabled Then
                FilterOpen()
            End If
        End If

        UIHelper.RemoveWaitCursor()
    End Sub

    ''' <summary>
    ''' In Filtertextboxes: if you Press Enter, FiltherApply, Escape FilterClear, PageUp CloseFilter
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FilterKeyDonwHandler(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Keys in the filter inputs: Enter applies the filter, Escape clears it, and PageUp
        ' toggles the panel, which closes it while it is open.
        UIHelper.SetWaitCursor()

        If e.Key = Key.Enter Then
            FilterApply()
            e.Handled = True
        ElseIf e.Key = Key.Escape Then
            FilterClear()
            e.Handled = True
        ElseIf e.Key = Key.PageUp Then
            FilterOpen()
            e.Handled = True
        End If

        UIHelper.RemoveWaitCursor()
    End Sub

    Private Sub tbxSearch_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles tbxSearch.TextChanged
        ' Pushes the typed text into SearchText with the guard set, so OnSearchTextChanged neither
        ' writes the box again nor starts a search. Typing runs a search only through Enter or the
        ' search button.
        If Not setSearchTextInProgress Then
            setSearchTextInProgress = True

            ' Records whether the user is typing in the box; SearchApply uses it to decide whether
            ' to clear a search that found nothing.
            textChanged = tbxSearch.IsFocused

            SetValue(SearchTextProperty, tbxSearch.Text)
            setSearchTextInProgress = False
        End If
    End Sub


#End Region

#Region "Checkboxes"
    ''' <summary>
    ''' Marks the selected saved filter as the default and stores that in the database.
    ''' </summary>
    Private Sub chkDefault_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkDefault.Checked
        If _itemsCollection Is Nothing Then Exit Sub
        If _itemsCollection.Count <= 0 Then Exit Sub
        If cbFilters.SelectedItem Is Nothing Then Exit Sub

        ' The entry at index 0 cannot become the default. The first real saved filter is selected
        ' instead, or the box is unchecked again when there is none.
        If cbFilters.Items.Count > 0 AndAlso (Equals(Me.cbFilters.SelectedItem, cbFilters.Items(0)) Or cbFilters.SelectedItem Is Nothing) Then
            If cbFilters.Items.Count <= 1 Then chkDefault.IsChecked = False : Exit Sub
            cbFilters.SelectedItem = cbFilters.Items(1)
        End If
        ' Selecting another filter runs cbFilters_SelectionChanged, which copies that filter's
        ' IsDefault into the box, so the box is checked again here.
        chkDefault.IsChecked = True
        Dim brwFilter As BrowserFilter = CType(cbFilters.SelectedItem, BrowserFilter)

        ' Nothing is written when the filter is already the default, for example when
        ' cbFilters_SelectionChanged checked the box for a default filter.
        If Not brwFilter.IsDefault Then

            Dim objString As String = _itemsCollection(0).GetType.FullName()
            Dim brwFilterKey As Guid = brwFilter.Key
            ' Relies on data-row items, because the data set of the first item holds the
            ' connection.
            Dim dbset As BaseDataSet = CType(_itemsCollection(0), IDataRowObject).DataSet()
            Dim dbFilterMigHelper As New DBFilterMigHelper(dbset.ProviderName, dbset.ConnectionString)

            brwFilter.IsDefault = True

            ' The database record is found by type name and key and keeps the filter's own login.
            dbFilterMigHelper.Update(objString, brwFilterKey, True, brwFilter.Userlogin)
        End If
    End Sub

    Private Sub chkDefault_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkDefault.Unchecked
        If _itemsCollection Is Nothing Then Exit Sub
        If _itemsCollection.Count <= 0 Then Exit Sub
        If cbFilters.SelectedItem Is Nothing Then Exit Sub

        chkDefault.IsChecked = False
        Dim brwFilter As BrowserFilter = CType(cbFilters.SelectedItem, BrowserFilter)

        ' Nothing is stored when the selected filter was not the default.
        If brwFilter.IsDefault Then

            Dim objString As String = _itemsCollection(0).GetType.FullName()
            Dim brwFilterKey As Guid = brwFilter.Key
            ' Other loaded filters with the same login, compared ignoring case, also lose their
            ' local IsDefault flag; only the selected filter is updated in the database.
            Dim defaultFilterList As List(Of BrowserFilter) = filterList.Where(Function(itm As BrowserFilter) itm.Key <> brwFilterKey AndAlso String.Equals(itm.Userlogin, brwFilter.Userlogin, StringComparison.InvariantCultureIgnoreCase)).ToList()

            For Each filter As BrowserFilter In defaultFilterList
                filter.IsDefault = False
            Next

            brwFilter.IsDefault = False

            Dim dbset As BaseDataSet = CType(_itemsCollection(0), IDataRowObject).DataSet()
            Dim dbFilterMigHelper As New DBFilterMigHelper(dbset.ProviderName, dbset.ConnectionString)

            dbFilterMigHelper.Update(objString, brwFilterKey, False, brwFilter.Userlogin)
        End If
    End Sub

#End Region

    Private Sub cbFilters_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbFilters.SelectionChanged
        If cbFilters.SelectedItem Is Nothing Then Return

        ' Mirrors the selected filter's default flag into chkDefault. For a saved filter, the
        ' resulting Checked or Unchecked handler finds IsDefault already matching and writes
        ' nothing to the database.
        chkDefault.IsChecked = CType(cbFilters.SelectedItem, BrowserFilter).IsDefault
    End Sub

    Private Sub BrowserControl_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        ' Starts with focus in the search box and its whole text selected, ready for typing.
        tbxSearch.Focus()
        tbxSearch.SelectAll()

        If filterList.Count > 0 Then
            ' The first saved filter marked as default is selected, shown as active, and the
            ' default box is checked; without one, the entry at index 0 is selected. This only
            ' selects; applying happens where FilterLoad and FilterApply run for a checked default
            ' box.
            Dim Filter As BrowserFilter = filterList.Where(Function(elem As BrowserFilter) elem.IsDefault).FirstOrDefault()
            If Not Filter Is Nothing Then
                cbFilters.SelectedItem = Filter
                txtFilterActive.Visibility = Visibility.Visible
                chkDefault.IsChecked = True
            Else
                cbFilters.SelectedItem = filterList(0)
                txtFilterActive.Visibility = Visibility.Collapsed
            End If

        End If

        ' Shows chkShowAll and the FilterProperty message again when CheckFilterProperty has made
        ' the box visible.
        If chkShowAll.Visibility = Visibility.Visible Then chkShowAll.Visibility = Visibility.Collapsed : chkShowAll.Visibility = Visibility.Visible : txtFilterPropertyActive.Visibility = Visibility.Visible

    End Sub


    ''' <summary>
    ''' Scrollhandler for the grid
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Scroll_Changed(ByVal sender As Object, ByVal e As ScrollChangedEventArgs)
        ' Copies the grid's horizontal offset to sv1, so the filter row scrolls with the columns.
        sv1.ScrollToHorizontalOffset(e.HorizontalOffset)
    End Sub

    Private Sub sv1_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles sv1.ScrollChanged
        ' And back again: scrolling sv1 moves the grid. The two handlers settle once both offsets
        ' are equal, because setting the current offset changes nothing.
        GetScrollViewer(dgvResult).ScrollToHorizontalOffset(sv1.HorizontalOffset)
    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree that returns the first ScrollViewer found; each child
    ''' and its whole subtree are searched before the next child. Returns Nothing for a Nothing
    ''' element or when no descendant is a ScrollViewer.
    ''' </summary>
    Private Shared Function GetScrollViewer(ByVal element As UIElement) As ScrollViewer

        If element Is Nothing Then
            Return Nothing
        End If

        Dim scrollViewer As ScrollViewer = Nothing

        For i As Integer = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(element) - 1

            If TypeOf System.Windows.Media.VisualTreeHelper.GetChild(element, i) Is ScrollViewer Then
                scrollViewer = CType(System.Windows.Media.VisualTreeHelper.GetChild(element, i), ScrollViewer)
            Else
                ' TryCast gives Nothing for visual children that are not UIElements, and that ends
                ' the branch.
                scrollViewer = GetScrollViewer(TryCast(System.Windows.Media.VisualTreeHelper.GetChild(element, i), UIElement))
            End If

            If scrollViewer IsNot Nothing Then
                Exit For
            End If
        Next

        Return scrollViewer

    End Function

    Private Sub brd0_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles brd0.GotFocus
        ' Shows the search area at full opacity and dims the filter area, so the focused part
        ' stands out; brd1_GotFocus does the reverse.
        Me.brd0.Opacity = 1
        Me.brd1.Opacity = 0.5

        sp0.Opacity = 1
        sp0Small.Opacity = 1
        sp1.Opacity = 0.5

    End Sub


    Private Sub brd1_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles brd1.GotFocus
        Me.brd0.Opacity = 0.5
        Me.brd1.Opacity = 1

        sp0.Opacity = 0.5
        sp0Small.Opacity = 0.5
        sp1.Opacity = 1

    End Sub


    Private Sub chkShowAll_Checked(sender As Object, e As RoutedEventArgs) Handles chkShowAll.Checked
        ' Refresh re-evaluates the view filter, whose IsFilterPropValueValid step now lets every
        ' item pass. The message stays hidden while the condition is lifted.
        listView.Refresh()
        Me.txtFilterPropertyActive.Visibility = Visibility.Collapsed
    End Sub

    Private Sub chkShowAll_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkShowAll.Unchecked
        ' Refreshing with the box unchecked applies the FilterProperty condition again.
        listView.Refresh()
        Me.txtFilterPropertyActive.Visibility = Visibility.Visible
    End Sub


    Private Sub Button_Export(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Only I/O errors are shown to the user in a message box with the window's title; other
        ' exceptions propagate.
        Try
            DataGridExcelExport.ExportToExcel(dgvResult, Nothing)
        Catch ex As System.IO.IOException
            System.Windows.MessageBox.Show(ex.Message, UIHelper.GetWindowTitle(Me), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Try
    End Sub

#End Region

#Region "Admin-Konsole"

    Private Sub txtQuantity_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles txtQuantity.PreviewMouseLeftButtonUp
        ' A click on txtQuantity with the left Ctrl and left Shift keys held asks for admin mode.
        If Keyboard.IsKeyDown(Key.LeftCtrl) AndAlso Keyboard.IsKeyDown(Key.LeftShift) Then
            ActivateAdminMode()
        End If

    End Sub

    Private Sub ActivateAdminMode()
        ' Acts only when admin mode is allowed and not yet on. AdminModeHelper.AdminMode supplies
        ' the new value, and the change callback then updates the grid's editability.
        If AllowAdminMode AndAlso Not Me.IsAdminModeOn Then
            Me.IsAdminModeOn = AdminModeHelper.AdminMode()
        End If
    End Sub

#End Region

#Region "Bind to Events"

    ''' <summary>
    ''' Occurs on every change of the <see cref="AllowEditable"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event AllowEditableChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(AllowEditableChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(AllowEditableChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="AllowEditableChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnAllowEditableChanged()
        ' Sets the grid-wide flag from AllowEditable alone, without looking at IsAdminModeOn or
        ' IsGridEditable; the ItemsSource callback and OnIsAdminModeOnChanged apply those.
        Me.dgvResult.IsReadOnly = Not Me.AllowEditable

        ' Columns are only ever switched to editable. Turning editing off relies on the grid-wide
        ' flag and leaves the column flags as they are.
        If AllowEditable Then
            For Each Column In dgvResult.Columns
                Column.IsReadOnly = Not Me.AllowEditable
            Next
        End If

        Dim e As New RoutedEventArgs(BrowserControl.AllowEditableChangedEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="SearchText"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event SearchTextChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SearchTextChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SearchTextChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="SearchTextChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnSearchTextChanged()

        ' Changes from outside, such as a binding, are copied into the box and searched at once:
        ' empty text clears the search, any other text applies it. Changes that came from typing
        ' skip this because the guard is set.
        If Not setSearchTextInProgress Then
            ' Setting the box raises TextChanged, which sets SearchText to the same value, so no
            ' second callback follows.
            Me.tbxSearch.Text = SearchText

            If String.IsNullOrWhiteSpace(Me.tbxSearch.Text) Then
                Me.SearchClear()
            Else
                Me.SearchApply()
            End If
        End If

        ' The event is raised for both kinds of change.
        Dim e As New RoutedEventArgs(BrowserControl.SearchTextChangedEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="UserLogin"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event UserLoginChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(UserLoginChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(UserLoginChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="UserLoginChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnUserLoginChanged()
        Dim e As New RoutedEventArgs(BrowserControl.UserLoginChangedEvent)
        ' The filter list depends on the login, so it is reloaded before subscribers hear about
        ' the change.
        LoadBrowserFilterList()
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="SelectedItem"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event SelectedItemChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectedItemChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedItemChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="SelectedItemChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnSelectedItemChanged()
        ' Pushes the selection into the grid.
        dgvResult.SelectedItem = Me.SelectedItem

        If SelectedItem IsNot Nothing Then
            dgvResult.ScrollIntoView(SelectedItem)
            ' The index is the item's position in the unfiltered snapshot, or -1 when it is not
            ' there. This assignment runs OnSelectedIndexChanged, which selects the same item
            ' again without a further change.
            SelectedIndex = _itemsCollection.IndexOf(SelectedItem)
        End If

        ' SelectedValue is recomputed through the read-only key so that bindings on it are
        ' notified.
        SetValue(SelectedValueProperty, GetPropValue(SelectedItem, SelectedValuePath))

        Dim e As New RoutedEventArgs(BrowserControl.SelectedItemChangedEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="SelectionMode"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event SelectionModeChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectionModeChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectionModeChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="SelectionModeChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnSelectionModeChanged()
        dgvResult.SelectionMode = SelectionMode
        Dim e As New RoutedEventArgs(BrowserControl.SelectionModeChangedEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="SelectionUnit"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event SelectionUnitChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectionUnitChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectionUnitChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


    ''' <summary>
    ''' Executes the <see cref="SelectionUnitChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnSelectionUnitChanged()
        dgvResult.SelectionUnit = SelectionUnit
        Dim e As New RoutedEventArgs(BrowserControl.SelectionUnitChangedEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="SelectedItems"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event SelectedItemsChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectedItemsChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedItemsChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="SelectedItemsChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnSelectedItemsChanged()
        Dim e As New RoutedEventArgs(BrowserControl.SelectedItemsChangedEvent)
        Me.RaiseEvent(e)
    End Sub


    ''' <summary>
    ''' Occurs on every change of the <see cref="SelectedIndex"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event SelectedIndexChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectedIndexChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedIndexChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="SelectedIndexChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnSelectedIndexChanged()
        If ItemsSource IsNot Nothing Then
            ' Only indexes from 0 to the snapshot count minus one select an item, which is read
            ' from ItemsSource at that position; for example, 2 selects the third item. -1 and any
            ' other value leave SelectedItem unchanged.
            If SelectedIndex > -1 And SelectedIndex < _itemsCollection.Count Then
                Me.SelectedItem = ItemsSource.Cast(Of Object)()(SelectedIndex)
            End If
        End If

        Dim e As New RoutedEventArgs(BrowserControl.SelectedIndexChangedEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="SelectedValuePath"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event SelectedValuePathChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectedValuePathChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedValuePathChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="SelectedValuePathChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnSelectedValuePathChanged()
        ' A new path means a new SelectedValue for the same item.
        SetValue(SelectedValueProperty, GetPropValue(SelectedItem, SelectedValuePath))

        Dim e As New RoutedEventArgs(BrowserControl.SelectedValuePathChangedEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="SelectedValue"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event SelectedValueChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectedValueChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedValueChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="SelectedValueChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnSelectedValueChanged()
        Dim e As New RoutedEventArgs(BrowserControl.SelectedValueChangedEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="ItemsSource"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event ItemsSourceChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(ItemsSourceChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(ItemsSourceChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


    ''' <summary>
    ''' Executes the <see cref="ItemsSourceChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnItemsSourceChanged()
        Dim e As New RoutedEventArgs(BrowserControl.ItemsSourceChangedEvent)
        ' Saved filters belong to the item type, so they are reloaded for the new items before the
        ' event is raised.
        LoadBrowserFilterList()
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every row enter pressed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event RowEnterPressed As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(RowEnterPressedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(RowEnterPressedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="RowEnterPressed"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnRowEnterPressed()
        Dim e As New RoutedEventArgs(BrowserControl.RowEnterPressedEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every row double click.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event RowDoubleClick As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(RowDoubleClickEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(RowDoubleClickEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="RowDoubleClick"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnRowDoubleClick()
        Dim e As New RoutedEventArgs(BrowserControl.RowDoubleClickEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="AllowAdminMode"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event AllowAdminModeChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(AllowAdminModeChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(AllowAdminModeChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="AllowAdminModeChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnAllowAdminModeChanged()
        Dim e As New RoutedEventArgs(BrowserControl.AllowAdminModeChangedEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="IsAdminModeOn"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event IsAdminModeOnChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(IsAdminModeOnChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(IsAdminModeOnChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="IsAdminModeOnChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnIsAdminModeOnChanged()

        ' Same editability table as the ItemsSource callback: with admin mode on, the grid is
        ' editable exactly when AllowEditable is True; with it off, IsGridEditable on the
        ' collection type is also required.
        If Me.IsAdminModeOn Then
            If AllowEditable Then dgvResult.IsReadOnly = False Else dgvResult.IsReadOnly = True
        Else
            If AllowEditable Then dgvResult.IsReadOnly = Not Me.ItemsSource.GetType.IsGridEditable Else dgvResult.IsReadOnly = True
        End If
        Dim e As New RoutedEventArgs(BrowserControl.IsAdminModeOnChangedEvent)
        Me.RaiseEvent(e)
    End Sub

    ''' <summary>
    ''' Occurs on every change of the <see cref="VisualState"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event VisualStateChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(VisualStateChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(VisualStateChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Executes the <see cref="VisualStateChanged"/> event.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnVisualStateChanged()
        ' Only Default and Small are handled; any other value leaves the buttons as they are.
        Select Case VisualState
            Case BrowserVisualState.Default
                spSearchBtnsDefault.Visibility = Visibility.Visible
                spSearchBtnsSmall.Visibility = Visibility.Collapsed

            Case BrowserVisualState.Small
                spSearchBtnsSmall.Visibility = Visibility.Visible
                spSearchBtnsDefault.Visibility = Visibility.Collapsed
        End Select

        Dim e As New RoutedEventArgs(BrowserControl.VisualStateChangedEvent)
        Me.RaiseEvent(e)
    End Sub

    Public Custom Event FilterPropertyChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(FilterPropertyChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(FilterPropertyChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Protected Sub OnFilterPropertyChanged()
        ' Resolves the new property against the current items and resets the view filter to it.
        CheckFilterProperty()

        Dim e As New RoutedEventArgs(BrowserControl.FilterPropertyChangedEvent)
        Me.RaiseEvent(e)
    End Sub

#Region "Property Changed"

    ''' <summary>
    ''' Bubbling routed events, one for each change method above, so handlers on parent elements
    ''' receive them as well.
    ''' </summary>
    Public Shared ReadOnly AllowEditableChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("AllowEditableChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly SearchTextChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SearchTextChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly UserLoginChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("UserLoginChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly SelectedItemChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedItemChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly SelectionModeChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectionModeChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly SelectionUnitChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectionUnitChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly SelectedItemsChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedItemsChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly SelectedIndexChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedIndexChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly SelectedValuePathChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedValuePathChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly SelectedValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedValueChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly ItemsSourceChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ItemsSourceChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly RowEnterPressedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("RowEnterPressed", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly RowDoubleClickEvent As RoutedEvent = EventManager.RegisterRoutedEvent("RowDoubleClick", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly AllowAdminModeChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("AllowAdminModeChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly IsAdminModeOnChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("IsAdminModeOnChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly VisualStateChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("VisualStateChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))

    Public Shared ReadOnly FilterPropertyChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("FilterPropertyChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserControl))


#End Region

#End Region

#End Region

    ''' <summary>
    ''' The window title for a list: the display name of the list's type, which carries the
    ''' attributes (as for IsGridEditable). "Such Browser" when there is none.
    ''' </summary>
    Public Shared Function GetTitle(ByVal items As IEnumerable) As String
        ' A Nothing list gives an empty title, which, like a blank display name, falls back to the
        ' fixed text.
        Dim tit As String = If(items Is Nothing, "", items.GetType.GetDisplayName)
        Return If(String.IsNullOrWhiteSpace(tit), "Such Browser", tit)
    End Function

End Class
