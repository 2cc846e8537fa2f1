' Implements a WPF templated control that steps through a collection's current item with first,
' previous, next and last buttons, plus a refresh button that requeries the source when it is an
' IDataTableObject. ItemsSource, CollectionView and Current are kept in step. Setting ItemsSource
' builds or keeps a default view, and setting CollectionView writes ItemsSource back from the
' view's SourceCollection and subscribes to the view's CurrentChanged. Setting Current moves the
' view to that item. Change notifications from the source, whether INotifyCollectionChanged or
' IBindingList, reposition the current item, and every path ends in EnableDisableButtons, which
' derives the buttons' enabled state. Button parts are found in OnApplyTemplate. Each click raises
' a cancellable ButtonClick and tries to save the current row before it moves.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media
Imports Ixtelix.Data
Imports Ixtelix.Windows.Tools

''' <summary>
''' The template is expected to supply five ImageButtons under these names, but any may be absent or
''' of another type, because each use of a button field below is guarded by a null check.
''' </summary>
<ContentProperty("Content")>
<TemplatePart(Name:="PART_ImgBtnRefresh", Type:=GetType(ImageButton))>
<TemplatePart(Name:="PART_ImgBtnNavFirst", Type:=GetType(ImageButton))>
<TemplatePart(Name:="PART_ImgBtnNavBack", Type:=GetType(ImageButton))>
<TemplatePart(Name:="PART_ImgBtnNavNext", Type:=GetType(ImageButton))>
<TemplatePart(Name:="PART_ImgBtnNavLast", Type:=GetType(ImageButton))>
Public Class DataNavigationControl
	Inherits Control

	''' <summary>
	''' Selects which navigation buttons are enabled. EmptyOrSingle disables all four. First
	''' disables first and previous, and Last disables next and last. InBetween enables all four.
	''' EmptyOrSingle is also used when Current cannot be found in the view.
	''' </summary>
	Private Enum NavigationStatus
		EmptyOrSingle
		First
		Last
		InBetween
	End Enum

	''' <summary>
	''' The change callback subscribes to the new source's change notifications and derives
	''' CollectionView from it, so a binding needs to supply only this property.
	''' </summary>
	Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
		DependencyProperty.Register(
			NameOf(ItemsSource),
			GetType(IEnumerable),
			GetType(DataNavigationControl),
			New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None, AddressOf OnItemsSourceChanged))

	''' <summary>
	''' The callback of this property sets ItemsSource to the view's SourceCollection, and the
	''' ItemsSource callback sets this property in turn. The equality guards in the shared
	''' callbacks, together with the check for an existing matching view, stop that exchange after
	''' one round.
	''' </summary>
	Public Shared ReadOnly CollectionViewProperty As DependencyProperty =
		DependencyProperty.Register(
			NameOf(CollectionView),
			GetType(ICollectionView),
			GetType(DataNavigationControl),
			New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnCollectionViewChanged))

	''' <summary>
	''' Two-way by default, so a bound source follows navigation. Writing it moves the view to the
	''' given item through OnCurrentChanged.
	''' </summary>
	Public Shared ReadOnly CurrentProperty As DependencyProperty =
		DependencyProperty.Register(
			NameOf(Current),
			GetType(Object),
			GetType(DataNavigationControl),
			New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or FrameworkPropertyMetadataOptions.AffectsRender Or FrameworkPropertyMetadataOptions.AffectsParentMeasure, AddressOf OnCurrentChanged))

	''' <summary>
	''' Collapses only the four navigation buttons. Visibility is reapplied in OnApplyTemplate, so a
	''' value set before the template exists still takes effect.
	''' </summary>
	Public Shared ReadOnly IsHiddenNavBtnsProperty As DependencyProperty =
		DependencyProperty.Register(
			NameOf(IsHiddenNavBtns),
			GetType(Boolean),
			GetType(DataNavigationControl),
			New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsHiddenNavBtnsChanged))

	Public Shared ReadOnly IsHiddenRefreshBtnProperty As DependencyProperty =
		DependencyProperty.Register(
			NameOf(IsHiddenRefreshBtn),
			GetType(Boolean),
			GetType(DataNavigationControl),
			New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsHiddenRefreshBtnChanged))

	''' <summary>
	''' This class never reads this style or the icon sources that follow, so they have an effect
	''' only where the template binds them.
	''' </summary>
	Public Shared ReadOnly NavigationButtonStyleProperty As DependencyProperty =
		DependencyProperty.Register(
			NameOf(NavigationButtonStyle),
			GetType(Style),
			GetType(DataNavigationControl),
			New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

	Public Shared ReadOnly RefreshIconSourceProperty As DependencyProperty =
		DependencyProperty.Register(
			NameOf(RefreshIconSource),
			GetType(ImageSource),
			GetType(DataNavigationControl),
			New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

	Public Shared ReadOnly FirstIconSourceProperty As DependencyProperty =
		DependencyProperty.Register(
			NameOf(FirstIconSource),
			GetType(ImageSource),
			GetType(DataNavigationControl),
			New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

	Public Shared ReadOnly BackIconSourceProperty As DependencyProperty =
		DependencyProperty.Register(
			NameOf(BackIconSource),
			GetType(ImageSource),
			GetType(DataNavigationControl),
			New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

	Public Shared ReadOnly NextIconSourceProperty As DependencyProperty =
		DependencyProperty.Register(
			NameOf(NextIconSource),
			GetType(ImageSource),
			GetType(DataNavigationControl),
			New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

	Public Shared ReadOnly LastIconSourceProperty As DependencyProperty =
		DependencyProperty.Register(
			NameOf(LastIconSource),
			GetType(ImageSource),
			GetType(DataNavigationControl),
			New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

	''' <summary>
	''' All of these routed events bubble. Each one is raised by the matching On... method after the
	''' control's own state has been updated.
	''' </summary>
	Public Shared ReadOnly ItemsSourceChangedEvent As RoutedEvent =
		EventManager.RegisterRoutedEvent(
			NameOf(ItemsSourceChanged),
			RoutingStrategy.Bubble,
			GetType(RoutedEventHandler),
			GetType(DataNavigationControl))

	Public Shared ReadOnly CollectionViewChangedEvent As RoutedEvent =
		EventManager.RegisterRoutedEvent(
			NameOf(CollectionViewChanged),
			RoutingStrategy.Bubble,
			GetType(RoutedEventHandler),
			GetType(DataNavigationControl))

	Public Shared ReadOnly CurrentChangedEvent As RoutedEvent =
		EventManager.RegisterRoutedEvent(
			NameOf(CurrentChanged),
			RoutingStrategy.Bubble,
			GetType(RoutedEventHandler),
			GetType(DataNavigationControl))

	''' <summary>
	''' Raised just before the IDataTableObject is requeried, and paired with AfterRefreshData,
	''' which is raised after the previous item has been looked up again.
	''' </summary>
	Public Shared ReadOnly BeforeRefreshDataEvent As RoutedEvent =
		EventManager.RegisterRoutedEvent(
			NameOf(BeforeRefreshData),
			RoutingStrategy.Bubble,
			GetType(RoutedEventHandler),
			GetType(DataNavigationControl))

	Public Shared ReadOnly AfterRefreshDataEvent As RoutedEvent =
		EventManager.RegisterRoutedEvent(
			NameOf(AfterRefreshData),
			RoutingStrategy.Bubble,
			GetType(RoutedEventHandler),
			GetType(DataNavigationControl))

	Public Shared ReadOnly IsHiddenNavBtnsChangedEvent As RoutedEvent =
		EventManager.RegisterRoutedEvent(
			NameOf(IsHiddenNavBtnsChanged),
			RoutingStrategy.Bubble,
			GetType(RoutedEventHandler),
			GetType(DataNavigationControl))

	Public Shared ReadOnly IsHiddenRefreshBtnChangedEvent As RoutedEvent =
		EventManager.RegisterRoutedEvent(
			NameOf(IsHiddenRefreshBtnChanged),
			RoutingStrategy.Bubble,
			GetType(RoutedEventHandler),
			GetType(DataNavigationControl))

	''' <summary>
	''' Raised first by every button handler. A handler that sets Cancel on the
	''' NavButtonClickRoutedEventArgs stops the save and the move, because each click handler checks
	''' Cancel immediately after raising the event.
	''' </summary>
	Public Shared ReadOnly ButtonClickEvent As RoutedEvent =
		EventManager.RegisterRoutedEvent(
			NameOf(ButtonClick),
			RoutingStrategy.Bubble,
			GetType(NavButtonClickRoutedEventHandler),
			GetType(DataNavigationControl))

	''' <summary>
	''' The current ICollectionView cast to the concrete CollectionView, which supplies the Count
	''' and IndexOf that ICollectionView lacks. It is Nothing when there is no view or the view is
	''' not a CollectionView, and then all navigation buttons stay disabled.
	''' </summary>
	Private tmpCV As CollectionView
	''' <summary>
	''' ItemsSource as IDataTableObject. Only a non-null value enables the refresh button and allows
	''' a requery.
	''' </summary>
	Private srcDataTableObject As IDataTableObject
	''' <summary>
	''' The button fields stay Nothing until OnApplyTemplate finds the matching template parts.
	''' </summary>
	Private _imgBtnRefresh As ImageButton
	Private _imgBtnNavFirst As ImageButton
	Private _imgBtnNavPrevious As ImageButton
	Private _imgBtnNavNext As ImageButton
	Private _imgBtnNavLast As ImageButton


	Shared Sub New()
		' Makes the control look up its default style, and therefore its template, under this type
		' rather than the base Control key.
		DefaultStyleKeyProperty.OverrideMetadata(GetType(DataNavigationControl), New FrameworkPropertyMetadata(GetType(DataNavigationControl)))
	End Sub

	<System.ComponentModel.Description("Source Collection of the elements on navigation.")>
	<System.ComponentModel.Category("Data")>
	<System.ComponentModel.Bindable(True)>
	<DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public Property ItemsSource As IEnumerable
		Get
			' The CLR wrapper is bypassed by bindings and XAML, which set the dependency property
			' directly, so any reaction to a change belongs in the change callbacks, not in these
			' accessors.
			Return GetValue(ItemsSourceProperty)
		End Get
		Set
			SetValue(ItemsSourceProperty, Value)
		End Set
	End Property

	<System.ComponentModel.Description("Collection View of the elements on navigation.")>
	<System.ComponentModel.Category("Data")>
	<System.ComponentModel.Bindable(True)>
	<DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public Property CollectionView As ICollectionView
		Get
			Return GetValue(CollectionViewProperty)
		End Get
		Set
			SetValue(CollectionViewProperty, Value)
		End Set
	End Property

	<System.ComponentModel.Description("The current element on navigation.")>
	<System.ComponentModel.Category("Common")>
	<System.ComponentModel.Bindable(True)>
	Public Property Current As Object
		Get
			Return GetValue(CurrentProperty)
		End Get
		Set
			SetValue(CurrentProperty, Value)
		End Set
	End Property

	<System.ComponentModel.Description("All the navigation buttons, except the refresh button, will be collapsed on the value is true.")>
	<System.ComponentModel.Category("Common")>
	<System.ComponentModel.Bindable(True)>
	Public Property IsHiddenNavBtns As Boolean
		Get
			Return GetValue(IsHiddenNavBtnsProperty)
		End Get
		Set
			SetValue(IsHiddenNavBtnsProperty, Value)
		End Set
	End Property

	<System.ComponentModel.Description("The refresh button will be collapsed on the value is true.")>
	<System.ComponentModel.Category("Common")>
	<System.ComponentModel.Bindable(True)>
	Public Property IsHiddenRefreshBtn As Boolean
		Get
			Return GetValue(IsHiddenRefreshBtnProperty)
		End Get
		Set
			SetValue(IsHiddenRefreshBtnProperty, Value)
		End Set
	End Property

	<System.ComponentModel.Description("The style for all the navigation buttons.")>
	<System.ComponentModel.Category("Common")>
	<System.ComponentModel.Bindable(True)>
	Public Property NavigationButtonStyle As Style
		Get
			Return GetValue(NavigationButtonStyleProperty)
		End Get
		Set
			SetValue(NavigationButtonStyleProperty, Value)
		End Set
	End Property

	<System.ComponentModel.Description("The image displayed on the refresh button.")>
	<System.ComponentModel.Category("Common")>
	<System.ComponentModel.Bindable(True)>
	Public Property RefreshIconSource As ImageSource
		Get
			Return GetValue(RefreshIconSourceProperty)
		End Get
		Set
			SetValue(RefreshIconSourceProperty, Value)
		End Set
	End Property

	<System.ComponentModel.Description("The image displayed on the go-to-first button.")>
	<System.ComponentModel.Category("Common")>
	<System.ComponentModel.Bindable(True)>
	Public Property FirstIconSource As ImageSource
		Get
			Return GetValue(FirstIconSourceProperty)
		End Get
		Set
			SetValue(FirstIconSourceProperty, Value)
		End Set
	End Property

	<System.ComponentModel.Description("The image displayed on the go-back button.")>
	<System.ComponentModel.Category("Common")>
	<System.ComponentModel.Bindable(True)>
	Public Property BackIconSource As ImageSource
		Get
			Return GetValue(BackIconSourceProperty)
		End Get
		Set
			SetValue(BackIconSourceProperty, Value)
		End Set
	End Property

	<System.ComponentModel.Description("The image displayed on the go-next button.")>
	<System.ComponentModel.Category("Common")>
	<System.ComponentModel.Bindable(True)>
	Public Property NextIconSource As ImageSource
		Get
			Return GetValue(NextIconSourceProperty)
		End Get
		Set
			SetValue(NextIconSourceProperty, Value)
		End Set
	End Property

	<System.ComponentModel.Description("The image displayed on the go-to-last button.")>
	<System.ComponentModel.Category("Common")>
	<System.ComponentModel.Bindable(True)>
	Public Property LastIconSource As ImageSource
		Get
			Return GetValue(LastIconSourceProperty)
		End Get
		Set
			SetValue(LastIconSourceProperty, Value)
		End Set
	End Property

	''' <summary>
	''' Compares only runtime types, never the values. It returns True for two Nothings, or for two
	''' objects where one type is assignable from the other. For example, two instances of one class
	''' give True, a base-class instance and a derived-class instance give True, two unrelated types
	''' give False, and Nothing against an object gives False.
	''' </summary>
	Private Shared Function CompareObj(obj1 As Object, obj2 As Object) As Boolean

		If obj1 Is Nothing AndAlso obj2 Is Nothing Then
			Return True
		ElseIf obj1 Is Nothing OrElse obj2 Is Nothing Then
			Return False
		ElseIf Not obj1.GetType.IsAssignableFrom(obj2.GetType) AndAlso Not obj2.GetType.IsAssignableFrom(obj1.GetType) Then
			Return False
		End If

		Return True

	End Function

	''' <summary>
	''' The shared change callbacks all follow one pattern: return when old and new are equal, then
	''' forward the values to the instance method, cast to the property's type where needed.
	''' </summary>
	Private Shared Sub OnItemsSourceChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

		If Object.Equals(e.OldValue, e.NewValue) Then Return

		Dim tc As DataNavigationControl = CType(source, DataNavigationControl)
		Dim oldvalue As IEnumerable = CType(e.OldValue, IEnumerable)
		Dim newvalue As IEnumerable = CType(e.NewValue, IEnumerable)
		tc.OnItemsSourceChanged(oldvalue, newvalue)

	End Sub

	Private Shared Sub OnCollectionViewChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

		If Object.Equals(e.OldValue, e.NewValue) Then Return

		Dim tc As DataNavigationControl = CType(source, DataNavigationControl)
		Dim oldvalue As ICollectionView = CType(e.OldValue, ICollectionView)
		Dim newvalue As ICollectionView = CType(e.NewValue, ICollectionView)
		tc.OnCollectionViewChanged(oldvalue, newvalue)

	End Sub

	Private Shared Sub OnCurrentChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

		' The instance method reads Current itself, so the old and new values are not passed on.
		If Object.Equals(e.OldValue, e.NewValue) Then Return

		Dim tc As DataNavigationControl = CType(source, DataNavigationControl)
		tc.OnCurrentChanged()

	End Sub

	Private Shared Sub OnIsHiddenNavBtnsChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

		If Object.Equals(e.OldValue, e.NewValue) Then Return

		Dim tc As DataNavigationControl = CType(source, DataNavigationControl)
		tc.OnIsHiddenNavBtnsChanged()

	End Sub

	Private Shared Sub OnIsHiddenRefreshBtnChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

		If Object.Equals(e.OldValue, e.NewValue) Then Return

		Dim tc As DataNavigationControl = CType(source, DataNavigationControl)
		tc.OnIsHiddenRefreshBtnChanged()

	End Sub

	''' <summary>
	''' Runs each time a template is applied. Each part is looked up by name, and TryCast yields
	''' Nothing for a missing part or one of the wrong type. Click is wired through
	''' WeakEventManager, so the buttons hold no strong reference to the control.
	''' </summary>
	Public Overrides Sub OnApplyTemplate()

		MyBase.OnApplyTemplate()

		' Without a template there are no parts to look up, and the button state is applied when a
		' template is later set.
		If Me.Template Is Nothing Then
			Return
		End If

		_imgBtnRefresh = TryCast(Me.Template.FindName("PART_ImgBtnRefresh", Me), ImageButton)
		If _imgBtnRefresh IsNot Nothing Then WeakEventManager(Of ImageButton, RoutedEventArgs).AddHandler(_imgBtnRefresh, "Click", AddressOf ImgBtnRefresh_Click)

		_imgBtnNavFirst = TryCast(Me.Template.FindName("PART_ImgBtnNavFirst", Me), ImageButton)
		If _imgBtnNavFirst IsNot Nothing Then WeakEventManager(Of ImageButton, RoutedEventArgs).AddHandler(_imgBtnNavFirst, "Click", AddressOf ImgBtnNavFirst_Click)

		_imgBtnNavPrevious = TryCast(Me.Template.FindName("PART_ImgBtnNavBack", Me), ImageButton)
		If _imgBtnNavPrevious IsNot Nothing Then WeakEventManager(Of ImageButton, RoutedEventArgs).AddHandler(_imgBtnNavPrevious, "Click", AddressOf ImgBtnNavPrevious_Click)

		_imgBtnNavNext = TryCast(Me.Template.FindName("PART_ImgBtnNavNext", Me), ImageButton)
		If _imgBtnNavNext IsNot Nothing Then WeakEventManager(Of ImageButton, RoutedEventArgs).AddHandler(_imgBtnNavNext, "Click", AddressOf ImgBtnNavNext_Click)

		_imgBtnNavLast = TryCast(Me.Template.FindName("PART_ImgBtnNavLast", Me), ImageButton)
		If _imgBtnNavLast IsNot Nothing Then WeakEventManager(Of ImageButton, RoutedEventArgs).AddHandler(_imgBtnNavLast, "Click", AddressOf ImgBtnNavLast_Click)

		' Property callbacks may have run before the buttons existed, when their null checks
		' turned them into no-ops, so the enabled state and the visibility are rebuilt here from
		' the current property values.
		EnableDisableButtons()
		EnableDisableRefreshBtn()
		ManageNavBtnsVisibility()
		ManageRefreshBtnVisibility()

	End Sub

	Private Sub DataNavigationControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

		' Because of CompareObj, a new data context of the same or a related type leaves
		' CollectionView as it is, unless it is another collection to navigate.
		If CompareObj(e.OldValue, e.NewValue) AndAlso Not TypeOf e.NewValue Is IEnumerable Then Return

		' ICollectionView is tested first because every ICollectionView is also IEnumerable. A
		' supplied view is used as it is rather than replaced by the default view of itself.
		If TypeOf e.NewValue Is ICollectionView Then
			Me.CollectionView = CType(e.NewValue, ICollectionView)
		ElseIf TypeOf e.NewValue Is IEnumerable Then
			Me.CollectionView = CollectionViewSource.GetDefaultView(e.NewValue)
		Else
			' A data context that is not a collection clears the view, and OnCollectionViewChanged
			' then disables the whole control. ItemsSource is left as it was.
			Me.CollectionView = Nothing
		End If

	End Sub

	''' <summary>
	''' Handles change notifications from an ItemsSource that implements INotifyCollectionChanged.
	''' It does nothing while there is no view or the concrete view is empty or missing.
	''' </summary>
	Private Sub SourceCollection_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)

		If Me.CollectionView Is Nothing Then
			Return
		ElseIf tmpCV Is Nothing OrElse tmpCV.Count = 0 Then
			Return
		End If

		Select Case e.Action
			' Any addition makes the last item current, wherever the new item was inserted. For
			' example, a fourth item added to three moves the view to position 3.
			Case NotifyCollectionChangedAction.Add
				Me.CollectionView.MoveCurrentToPosition(tmpCV.Count - 1)
				EnableDisableButtons()

			' A removal at or past the last position moves to the last item. A removal at a later
			' index moves to the item before it; for example, removing index 2 when five items
			' remain moves to position 1. Removing index 0 selects position 0 unless the view is
			' already there.
			Case NotifyCollectionChangedAction.Remove
				If e.OldStartingIndex >= tmpCV.Count - 1 Then
					Me.CollectionView.MoveCurrentToPosition(tmpCV.Count - 1)
				ElseIf e.OldStartingIndex > 0 Then
					Me.CollectionView.MoveCurrentToPosition(e.OldStartingIndex - 1)
				ElseIf e.OldStartingIndex <> Me.CollectionView.CurrentPosition Then
					Me.CollectionView.MoveCurrentToPosition(e.OldStartingIndex)
				End If
				EnableDisableButtons()

			' Visual Basic Case blocks do not fall through, so Replace and Move do nothing here,
			' and only Reset recomputes the button state.
			Case NotifyCollectionChangedAction.Replace
			Case NotifyCollectionChangedAction.Move
			Case NotifyCollectionChangedAction.Reset
				EnableDisableButtons()

		End Select

	End Sub

	''' <summary>
	''' Handles the IBindingList counterpart of the handler above, for sources that do not implement
	''' INotifyCollectionChanged. Other ListChangedType values, such as ItemChanged and ItemMoved,
	''' are ignored.
	''' </summary>
	Private Sub SourceCollection_ListChanged(sender As Object, e As ListChangedEventArgs)

		If Me.CollectionView Is Nothing Then
			Return
		ElseIf tmpCV Is Nothing OrElse tmpCV.Count = 0 Then
			Return
		End If

		Select Case e.ListChangedType
			Case ListChangedType.ItemAdded
				Me.CollectionView.MoveCurrentToPosition(tmpCV.Count - 1)
				EnableDisableButtons()

			Case ListChangedType.ItemDeleted
				' Unlike the CollectionChanged path, a deletion selects the item now at NewIndex,
				' which is the one that followed the deleted item. For example, deleting index 2
				' when five items remain moves to position 2. A deletion at the end moves to the
				' last item.
				If e.NewIndex >= tmpCV.Count - 1 Then
					Me.CollectionView.MoveCurrentToPosition(tmpCV.Count - 1)
				Else
					Me.CollectionView.MoveCurrentToPosition(e.NewIndex)
				End If
				EnableDisableButtons()

			Case ListChangedType.Reset
				EnableDisableButtons()

		End Select

	End Sub

	''' <summary>
	''' Returns True without saving when Current is not an IDataRowObject, so plain items never
	''' block navigation. Otherwise the result of UIHelper.TrySave decides whether the caller may go
	''' on, and False aborts the move or the refresh.
	''' </summary>
	Private Function TrySave() As Boolean

		Dim _row As IDataRowObject = TryCast(Me.Current, IDataRowObject)

		If _row Is Nothing Then Return True

		Dim title As String = UIHelper.GetWindowTitle(Me)

		Return UIHelper.TrySave(_row, title, False, False, False)

	End Function

	''' <summary>
	''' Keeps Current in step whenever the view moves, whether a button, a collection change or
	''' outside code moved it, and then recomputes the buttons.
	''' </summary>
	Private Sub CollectionView_CurrentChanged(sender As Object, e As EventArgs)

		Me.Current = Me.CollectionView.CurrentItem

		EnableDisableButtons()

	End Sub

	''' <summary>
	''' First brings the view's current position into range, then chooses a NavigationStatus from
	''' the index of Current. With five items, index 0 gives First, index 4 gives Last and index 2
	''' gives InBetween. An item that is not in the view (IndexOf -1) disables every button.
	''' </summary>
	Private Sub EnableDisableButtons()

		If tmpCV Is Nothing Then
			ManageNavigateButtons(NavigationStatus.EmptyOrSingle)
			Return
		End If

		' An empty view is moved to position -1. A position past the end, such as 5 with five
		' items, goes to the last item, and -1 with items present goes to the first. These moves
		' can raise the view's CurrentChanged, which updates Current and re-enters this method
		' before the checks below run.
		If Me.CollectionView IsNot Nothing Then
			If tmpCV.Count = 0 Then
				Me.CollectionView.MoveCurrentToPosition(-1)
			ElseIf Me.CollectionView.CurrentPosition > tmpCV.Count - 1 Then
				Me.CollectionView.MoveCurrentToLast()
			ElseIf Me.CollectionView.CurrentPosition < 0 Then
				Me.CollectionView.MoveCurrentToFirst()
			End If
		End If

		' Zero or one item leaves nothing to navigate to, so all four buttons are disabled.
		If tmpCV.Count = 0 OrElse tmpCV.Count = 1 Then
			ManageNavigateButtons(NavigationStatus.EmptyOrSingle)
			Return
		End If

		' With two or more items and no Current, the buttons act as if the first item were
		' selected, so next and last stay usable.
		If Me.Current Is Nothing Then
			ManageNavigateButtons(NavigationStatus.First)
			Return
		End If

		Dim index As Integer = tmpCV.IndexOf(Me.Current)
		If index < 0 Then
			ManageNavigateButtons(NavigationStatus.EmptyOrSingle)
		ElseIf index = 0 Then
			ManageNavigateButtons(NavigationStatus.First)
		ElseIf index = tmpCV.Count - 1 Then
			ManageNavigateButtons(NavigationStatus.Last)
		Else
			ManageNavigateButtons(NavigationStatus.InBetween)
		End If

	End Sub

	''' <summary>
	''' The refresh button is enabled only when the source can be requeried, that is, when it is an
	''' IDataTableObject.
	''' </summary>
	Private Sub EnableDisableRefreshBtn()

		If _imgBtnRefresh Is Nothing Then
			Return
		ElseIf srcDataTableObject Is Nothing Then
			_imgBtnRefresh.IsEnabled = False
		Else
			_imgBtnRefresh.IsEnabled = True
		End If

	End Sub

	''' <summary>
	''' Applies the enable pattern described on NavigationStatus, skipping each button that the
	''' template did not supply.
	''' </summary>
	Private Sub ManageNavigateButtons(ByVal status As NavigationStatus)

		Select Case status

			Case NavigationStatus.EmptyOrSingle
				If _imgBtnNavFirst IsNot Nothing Then _imgBtnNavFirst.IsEnabled = False
				If _imgBtnNavPrevious IsNot Nothing Then _imgBtnNavPrevious.IsEnabled = False
				If _imgBtnNavNext IsNot Nothing Then _imgBtnNavNext.IsEnabled = False
				If _imgBtnNavLast IsNot Nothing Then _imgBtnNavLast.IsEnabled = False

			Case NavigationStatus.First
				If _imgBtnNavFirst IsNot Nothing Then _imgBtnNavFirst.IsEnabled = False
				If _imgBtnNavPrevious IsNot Nothing Then _imgBtnNavPrevious.IsEnabled = False
				If _imgBtnNavNext IsNot Nothing Then _imgBtnNavNext.IsEnabled = True
				If _imgBtnNavLast IsNot Nothing Then _imgBtnNavLast.IsEnabled = True

			Case NavigationStatus.Last
				If _imgBtnNavFirst IsNot Nothing Then _imgBtnNavFirst.IsEnabled = True
				If _imgBtnNavPrevious IsNot Nothing Then _imgBtnNavPrevious.IsEnabled = True
				If _imgBtnNavNext IsNot Nothing Then _imgBtnNavNext.IsEnabled = False
				If _imgBtnNavLast IsNot Nothing Then _imgBtnNavLast.IsEnabled = False

			Case NavigationStatus.InBetween
				If _imgBtnNavFirst IsNot Nothing Then _imgBtnNavFirst.IsEnabled = True
				If _imgBtnNavPrevious IsNot Nothing Then _imgBtnNavPrevious.IsEnabled = True
				If _imgBtnNavNext IsNot Nothing Then _imgBtnNavNext.IsEnabled = True
				If _imgBtnNavLast IsNot Nothing Then _imgBtnNavLast.IsEnabled = True

			Case Else
				Return
		End Select

	End Sub

	''' <summary>
	''' Shows or collapses the four navigation buttons together. The refresh button is handled
	''' separately by ManageRefreshBtnVisibility.
	''' </summary>
	Private Sub ManageNavBtnsVisibility()

		If Me.IsHiddenNavBtns Then
			If _imgBtnNavFirst IsNot Nothing Then _imgBtnNavFirst.Visibility = System.Windows.Visibility.Collapsed
			If _imgBtnNavPrevious IsNot Nothing Then _imgBtnNavPrevious.Visibility = System.Windows.Visibility.Collapsed
			If _imgBtnNavNext IsNot Nothing Then _imgBtnNavNext.Visibility = System.Windows.Visibility.Collapsed
			If _imgBtnNavLast IsNot Nothing Then _imgBtnNavLast.Visibility = System.Windows.Visibility.Collapsed
		Else
			If _imgBtnNavFirst IsNot Nothing Then _imgBtnNavFirst.Visibility = System.Windows.Visibility.Visible
			If _imgBtnNavPrevious IsNot Nothing Then _imgBtnNavPrevious.Visibility = System.Windows.Visibility.Visible
			If _imgBtnNavNext IsNot Nothing Then _imgBtnNavNext.Visibility = System.Windows.Visibility.Visible
			If _imgBtnNavLast IsNot Nothing Then _imgBtnNavLast.Visibility = System.Windows.Visibility.Visible
		End If

	End Sub

	Private Sub ManageRefreshBtnVisibility()

		If Me.IsHiddenRefreshBtn Then
			If _imgBtnRefresh IsNot Nothing Then _imgBtnRefresh.Visibility = System.Windows.Visibility.Collapsed
		Else
			If _imgBtnRefresh IsNot Nothing Then _imgBtnRefresh.Visibility = System.Windows.Visibility.Visible
		End If

	End Sub

	''' <summary>
	''' Refresh runs in this order: raise the cancellable ButtonClick, save the current row, read
	''' its Key, requery the source, then reselect the item with the same Key. The requery is
	''' bracketed by the Before and After refresh events.
	''' </summary>
	Private Sub ImgBtnRefresh_Click(sender As Object, e As RoutedEventArgs)

		If srcDataTableObject Is Nothing Then Return

		Dim newEventArgs As New NavButtonClickRoutedEventArgs(NavButtonType.Refresh, ButtonClickEvent, Me)
		OnButtonClick(newEventArgs)
		If newEventArgs.Cancel Then Return

		' Get the current ID, so that the same item can be
		' selected after refresh (if it still exists).
		If Me.Current IsNot Nothing AndAlso Not TrySave() Then Return

		UIServices.SetBusyState()

		' The items are expected to expose an instance property named Key that holds a Guid. It is
		' read by reflection, whether it is public or not.
		Dim bFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
		Dim id As Guid = Nothing
		If Me.Current IsNot Nothing Then id = Me.Current.GetType.GetProperty("Key", bFlags).GetValue(Me.Current)

		OnBeforeRefreshData()
		srcDataTableObject.Requery()
		' srcDataTableObject is the ItemsSource object, so it is enumerated directly. When no item
		' carries the saved Key, FirstOrDefault yields Nothing and Current is cleared. Setting
		' Current also moves the view through OnCurrentChanged.
		If Me.Current IsNot Nothing Then Me.Current = CType(srcDataTableObject, IEnumerable).Cast(Of Object).Where(Function(itm) CType(itm.GetType.GetProperty("Key", bFlags).GetValue(itm), Guid).Equals(id)).FirstOrDefault
		OnAfterRefreshData()

	End Sub

	Private Sub ImgBtnNavFirst_Click(sender As Object, e As RoutedEventArgs)

		Dim newEventArgs As New NavButtonClickRoutedEventArgs(NavButtonType.First, ButtonClickEvent, Me)
		OnButtonClick(newEventArgs)
		If newEventArgs.Cancel Then Return

		If Me.Current IsNot Nothing AndAlso Not TrySave() Then Return

		If Me.CollectionView IsNot Nothing Then
			UIServices.SetBusyState()
			' MoveCurrentToFirst returns True when the new position holds an item, and the buttons
			' are then set at once. The view's CurrentChanged recomputes them as well.
			If Me.CollectionView.MoveCurrentToFirst Then ManageNavigateButtons(NavigationStatus.First)
		End If

	End Sub

	Private Sub ImgBtnNavPrevious_Click(sender As Object, e As RoutedEventArgs)

		Dim newEventArgs As New NavButtonClickRoutedEventArgs(NavButtonType.Previous, ButtonClickEvent, Me)
		OnButtonClick(newEventArgs)
		If newEventArgs.Cancel Then Return

		If Me.Current IsNot Nothing AndAlso Not TrySave() Then Return

		If Me.CollectionView IsNot Nothing Then
			UIServices.SetBusyState()
			' Unlike first and last, the buttons are updated here only through the view's
			' CurrentChanged handler.
			Me.CollectionView.MoveCurrentToPrevious()
		End If

	End Sub

	Private Sub ImgBtnNavNext_Click(sender As Object, e As RoutedEventArgs)

		Dim newEventArgs As New NavButtonClickRoutedEventArgs(NavButtonType.Next, ButtonClickEvent, Me)
		OnButtonClick(newEventArgs)
		If newEventArgs.Cancel Then Return

		If Me.Current IsNot Nothing AndAlso Not TrySave() Then Return

		If Me.CollectionView IsNot Nothing Then
			UIServices.SetBusyState()
			Me.CollectionView.MoveCurrentToNext()
		End If

	End Sub

	Private Sub ImgBtnNavLast_Click(sender As Object, e As RoutedEventArgs)

		Dim newEventArgs As New NavButtonClickRoutedEventArgs(NavButtonType.Last, ButtonClickEvent, Me)
		OnButtonClick(newEventArgs)
		If newEventArgs.Cancel Then Return

		If Me.Current IsNot Nothing AndAlso Not TrySave() Then Return

		If Me.CollectionView IsNot Nothing Then
			UIServices.SetBusyState()
			If Me.CollectionView.MoveCurrentToLast Then ManageNavigateButtons(NavigationStatus.Last)
		End If

	End Sub

	''' <summary>
	''' The old source is unsubscribed under the same interface it was subscribed with.
	''' INotifyCollectionChanged takes precedence over IBindingList on both sides, so a source that
	''' implements both is followed only through CollectionChanged.
	''' </summary>
	Protected Sub OnItemsSourceChanged(oldValue As IEnumerable, newValue As IEnumerable)

		If oldValue IsNot Nothing Then
			If TypeOf oldValue Is INotifyCollectionChanged Then
				CollectionChangedEventManager.RemoveHandler(TryCast(oldValue, INotifyCollectionChanged), AddressOf SourceCollection_CollectionChanged)
			ElseIf TypeOf oldValue Is IBindingList Then
				WeakEventManager(Of IBindingList, ListChangedEventArgs).RemoveHandler(TryCast(oldValue, IBindingList), "ListChanged", AddressOf SourceCollection_ListChanged)
			End If
		End If

		If newValue Is Nothing Then
			' Clearing the view runs OnCollectionViewChanged, which disables the control and drops
			' the CurrentChanged subscription.
			MyBase.SetValue(CollectionViewProperty, Nothing)
			srcDataTableObject = Nothing
			EnableDisableRefreshBtn()
		Else
			If TypeOf newValue Is INotifyCollectionChanged Then
				CollectionChangedEventManager.AddHandler(TryCast(newValue, INotifyCollectionChanged), AddressOf SourceCollection_CollectionChanged)
			ElseIf TypeOf newValue Is IBindingList Then
				WeakEventManager(Of IBindingList, ListChangedEventArgs).AddHandler(TryCast(newValue, IBindingList), "ListChanged", AddressOf SourceCollection_ListChanged)
			End If
			' Setting CollectionViewProperty runs OnCollectionViewChanged. A view that already
			' wraps this source, such as one supplied directly, is kept as it is.
			If Me.CollectionView Is Nothing OrElse Not Object.Equals(Me.CollectionView.SourceCollection, newValue) Then MyBase.SetValue(CollectionViewProperty, CollectionViewSource.GetDefaultView(newValue))
			srcDataTableObject = TryCast(newValue, IDataTableObject)
			EnableDisableRefreshBtn()
		End If

		' Raised last, after the view and the button state agree with the new source, so handlers
		' see consistent state.
		EnableDisableButtons()

		Dim newEventArgs As New RoutedEventArgs(ItemsSourceChangedEvent)
		RaiseEvent ItemsSourceChanged(Me, newEventArgs)

	End Sub

	''' <summary>
	''' Exposes the routed event as a CLR event. RaiseEvent hands e to UIElement.RaiseEvent, so the
	''' sender argument is ignored and the source comes from the event args. The other custom events
	''' below follow the same pattern.
	''' </summary>
	Public Custom Event ItemsSourceChanged As RoutedEventHandler

		AddHandler(ByVal value As RoutedEventHandler)
			Me.AddHandler(ItemsSourceChangedEvent, value)
		End AddHandler
		RemoveHandler(ByVal value As RoutedEventHandler)
			Me.RemoveHandler(ItemsSourceChangedEvent, value)
		End RemoveHandler
		RaiseEvent(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
			Me.RaiseEvent(e)
		End RaiseEvent

	End Event

	''' <summary>
	''' Moves the CurrentChanged subscription to the new view and feeds its SourceCollection back
	''' into ItemsSource, which resubscribes to the source's change notifications when the source
	''' differs. It then either pushes an existing Current into the view or adopts the view's
	''' current item.
	''' </summary>
	Protected Sub OnCollectionViewChanged(ByVal oldValue As ICollectionView, ByVal newValue As ICollectionView)

		If oldValue IsNot Nothing Then CurrentChangedEventManager.RemoveHandler(oldValue, AddressOf CollectionView_CurrentChanged)

		If newValue IsNot Nothing Then
			CurrentChangedEventManager.AddHandler(newValue, AddressOf CollectionView_CurrentChanged)
			Me.ItemsSource = newValue.SourceCollection
			' By the time this callback runs, the property already holds newValue, so
			' CollectionView here is the new view.
			If Me.Current IsNot Nothing Then
				UIServices.SetBusyState()
				Me.CollectionView.MoveCurrentTo(Me.Current)
			Else
				Me.Current = newValue.CurrentItem
			End If
			' tmpCV is assigned only after the steps above, so any EnableDisableButtons call they
			' trigger still sees the previous view. The call below then uses the new one.
			Me.tmpCV = TryCast(newValue, CollectionView)
			' The whole control, refresh button included, is enabled exactly when a view is
			' present.
			Me.IsEnabled = True
		Else
			Me.tmpCV = Nothing
			Me.IsEnabled = False
		End If

		EnableDisableButtons()

		Dim newEventArgs As New RoutedEventArgs(CollectionViewChangedEvent)
		RaiseEvent CollectionViewChanged(Me, newEventArgs)

	End Sub

	Public Custom Event CollectionViewChanged As RoutedEventHandler

		AddHandler(ByVal value As RoutedEventHandler)
			Me.AddHandler(CollectionViewChangedEvent, value)
		End AddHandler
		RemoveHandler(ByVal value As RoutedEventHandler)
			Me.RemoveHandler(CollectionViewChangedEvent, value)
		End RemoveHandler
		RaiseEvent(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
			Me.RaiseEvent(e)
		End RaiseEvent

	End Event

	Protected Sub OnCurrentChanged()

		' Pushes Current into the view. When the item is not in the view, the view moves to no
		' current item, and its CurrentChanged then sets Current to Nothing.
		If Me.CollectionView IsNot Nothing Then
			UIServices.SetBusyState()
			Me.CollectionView.MoveCurrentTo(Me.Current)
		End If

		Dim newEventArgs As New RoutedEventArgs(CurrentChangedEvent, Me)
		RaiseEvent CurrentChanged(Me, newEventArgs)

	End Sub

	Public Custom Event CurrentChanged As RoutedEventHandler

		AddHandler(ByVal value As RoutedEventHandler)
			Me.AddHandler(CurrentChangedEvent, value)
		End AddHandler
		RemoveHandler(ByVal value As RoutedEventHandler)
			Me.RemoveHandler(CurrentChangedEvent, value)
		End RemoveHandler
		RaiseEvent(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
			Me.RaiseEvent(e)
		End RaiseEvent

	End Event

	Protected Sub OnBeforeRefreshData()

		Dim newEventArgs As New RoutedEventArgs(BeforeRefreshDataEvent, Me)
		RaiseEvent BeforeRefreshData(Me, newEventArgs)

	End Sub

	Public Custom Event BeforeRefreshData As RoutedEventHandler

		AddHandler(ByVal value As RoutedEventHandler)
			Me.AddHandler(BeforeRefreshDataEvent, value)
		End AddHandler
		RemoveHandler(ByVal value As RoutedEventHandler)
			Me.RemoveHandler(BeforeRefreshDataEvent, value)
		End RemoveHandler
		RaiseEvent(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
			Me.RaiseEvent(e)
		End RaiseEvent

	End Event

	Protected Sub OnAfterRefreshData()

		Dim newEventArgs As New RoutedEventArgs(AfterRefreshDataEvent, Me)
		RaiseEvent AfterRefreshData(Me, newEventArgs)

	End Sub

	Public Custom Event AfterRefreshData As RoutedEventHandler

		AddHandler(ByVal value As RoutedEventHandler)
			Me.AddHandler(AfterRefreshDataEvent, value)
		End AddHandler
		RemoveHandler(ByVal value As RoutedEventHandler)
			Me.RemoveHandler(AfterRefreshDataEvent, value)
		End RemoveHandler
		RaiseEvent(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
			Me.RaiseEvent(e)
		End RaiseEvent

	End Event

	Protected Sub OnIsHiddenNavBtnsChanged()

		' Only the visibility changes here. The enabled state of the buttons is left as it is.
		ManageNavBtnsVisibility()

		Dim newEventArgs As New RoutedEventArgs(IsHiddenNavBtnsChangedEvent)
		RaiseEvent IsHiddenNavBtnsChanged(Me, newEventArgs)

	End Sub

	Public Custom Event IsHiddenNavBtnsChanged As RoutedEventHandler

		AddHandler(ByVal value As RoutedEventHandler)
			Me.AddHandler(IsHiddenNavBtnsChangedEvent, value)
		End AddHandler
		RemoveHandler(ByVal value As RoutedEventHandler)
			Me.RemoveHandler(IsHiddenNavBtnsChangedEvent, value)
		End RemoveHandler
		RaiseEvent(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
			Me.RaiseEvent(e)
		End RaiseEvent

	End Event

	Protected Sub OnIsHiddenRefreshBtnChanged()

		ManageRefreshBtnVisibility()

		Dim newEventArgs As New RoutedEventArgs(IsHiddenRefreshBtnChangedEvent)
		RaiseEvent IsHiddenRefreshBtnChanged(Me, newEventArgs)

	End Sub

	Public Custom Event IsHiddenRefreshBtnChanged As RoutedEventHandler

		AddHandler(ByVal value As RoutedEventHandler)
			Me.AddHandler(IsHiddenRefreshBtnChangedEvent, value)
		End AddHandler
		RemoveHandler(ByVal value As RoutedEventHandler)
			Me.RemoveHandler(IsHiddenRefreshBtnChangedEvent, value)
		End RemoveHandler
		RaiseEvent(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
			Me.RaiseEvent(e)
		End RaiseEvent

	End Event

	''' <summary>
	''' UIElement.RaiseEvent invokes the handlers synchronously, so the Cancel value is final by the
	''' time the caller checks it.
	''' </summary>
	Protected Sub OnButtonClick(ByVal newEventArgs As NavButtonClickRoutedEventArgs)
		Me.RaiseEvent(newEventArgs)
	End Sub

	Public Custom Event ButtonClick As NavButtonClickRoutedEventHandler

		AddHandler(ByVal value As NavButtonClickRoutedEventHandler)
			Me.AddHandler(ButtonClickEvent, value)
		End AddHandler
		RemoveHandler(ByVal value As NavButtonClickRoutedEventHandler)
			Me.RemoveHandler(ButtonClickEvent, value)
		End RemoveHandler
		RaiseEvent(ByVal sender As System.Object, ByVal e As NavButtonClickRoutedEventArgs)
			Me.RaiseEvent(e)
		End RaiseEvent

	End Event

End Class
