' Hosts one BrowserControl, bc, and mirrors eight of its properties as dependency properties on
' the window. Each property is paired with a bubbling routed event named after it with Changed
' appended. Data moves in two directions. Handlers for bc's change events copy bc's value into the
' window property, and for every property except SelectedValue the change callback writes the
' window value back into bc before raising the window's event. UserLogin and FilterProperty only
' flow from the window to bc, and SelectedValue only flows from bc to the window. An ItemsSource
' change also retitles the window, and the lifecycle handlers pass the window to WinStateSaver and
' UIHelper.
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports Ixtelix.Windows.Tools

''' <summary>
''' Window that wraps a single BrowserControl named bc. Every mirrored property follows the
''' same pattern. A change raised by bc is copied into the window's property. The property's
''' callback then pushes the value back to bc and raises the window's routed event.
''' </summary>
Public Class BrowserWindow

    ''' <summary>
    ''' InitializeComponent builds the markup tree and assigns the element named bc. The Handles bc
    ''' clauses below are wired when that field is assigned, so bc's change events reach this window
    ''' only after this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub


#Region " Declaration "

#Region " SearchText Member "

    ''' <summary>
    ''' Default is an empty string. This property lacks BindsTwoWayByDefault, so a binding targeting
    ''' it runs one-way unless the binding sets its Mode.
    ''' </summary>
    Public Shared ReadOnly SearchTextProperty As DependencyProperty = _
        DependencyProperty.Register("SearchText", _
                                    GetType(String), _
                                    GetType(BrowserWindow), _
                                    New FrameworkPropertyMetadata("", _
                                                                  New PropertyChangedCallback(AddressOf OnSearchTextChanged)))

    <Category("Data")> _
    <Bindable(True)>
    <DefaultValue("")> _
    Public Property SearchText() As String
        Get
            Return GetValue(SearchTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SearchTextProperty, value)
        End Set
    End Property

    Private Shared Sub OnSearchTextChanged(ByVal source As DependencyObject, _
                                           ByVal e As DependencyPropertyChangedEventArgs)
        ' The guard stops the mirror from cycling. Example: bc changes its text to "abc", and the
        ' window property moves from "" to "abc", so this callback runs. The write-back then hands
        ' bc the "abc" it already holds.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, BrowserWindow).OnSearchTextChanged()
        End If
    End Sub

    ''' <summary>
    ''' This is the bc-to-window direction. Assigning the window property fires OnSearchTextChanged
    ''' above, so a change that starts in bc still raises the window's own event.
    ''' </summary>
    Private Sub bc_SearchTextChanged(sender As Object, e As RoutedEventArgs) Handles bc.SearchTextChanged
        Me.SearchText = bc.SearchText
    End Sub

    ''' <summary>
    ''' bc is updated before the event is raised, so a handler of the window event that reads bc
    ''' sees the new value.
    ''' </summary>
    Protected Sub OnSearchTextChanged()
        bc.SearchText = Me.SearchText
        Dim args As New RoutedEventArgs(BrowserWindow.SearchTextChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    ''' <summary>
    ''' Maps the CLR event onto the routed event, so AddHandler and RemoveHandler register with the
    ''' routing system. The RaiseEvent block ignores sender and routes e from this window.
    ''' </summary>
    Public Shadows Custom Event SearchTextChanged As RoutedEventHandler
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

#End Region

#Region " UserLogin Member "

    ''' <summary>
    ''' The default is Environment.UserName, read once when the class's shared fields initialize. No
    ''' handler copies bc's value back, so the window is the only writer in this pair.
    ''' </summary>
    Public Shared ReadOnly UserLoginProperty As DependencyProperty = _
        DependencyProperty.Register("UserLogin", _
                                    GetType(String), _
                                    GetType(BrowserWindow), _
                                    New FrameworkPropertyMetadata(Environment.UserName, _
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
                                                                  New PropertyChangedCallback(AddressOf OnUserLoginChanged)))
    <Category("Data")> _
    <Bindable(True)>
    <DefaultValue("")> _
    Public Property UserLogin() As String
        Get
            Return GetValue(UserLoginProperty)
        End Get
        Set(ByVal value As String)
            SetValue(UserLoginProperty, value)
        End Set
    End Property

    Private Shared Sub OnUserLoginChanged(ByVal source As DependencyObject, _
                                           ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, BrowserWindow).OnUserLoginChanged()
        End If
    End Sub

    ''' <summary>
    ''' The callback runs only on a change, so the metadata default is not copied to bc until
    ''' UserLogin is first set to a different value.
    ''' </summary>
    Protected Sub OnUserLoginChanged()
        bc.UserLogin = Me.UserLogin
        Dim args As New RoutedEventArgs(BrowserWindow.UserLoginChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    Public Shadows Custom Event UserLoginChanged As RoutedEventHandler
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

#End Region

#Region " SelectedItem Member "

    ''' <summary>
    ''' Default is Nothing. Object.Equals in the callback treats Nothing on both sides as equal, so
    ''' clearing an already empty selection raises nothing.
    ''' </summary>
    Public Shared ReadOnly SelectedItemProperty As DependencyProperty = _
        DependencyProperty.Register("SelectedItem", _
                                    GetType(Object), _
                                    GetType(BrowserWindow), _
                                    New FrameworkPropertyMetadata(Nothing, _
                                                                  New PropertyChangedCallback(AddressOf OnSelectedItemChanged)))

    <Category("Data")> _
    <Bindable(True)>
    Public Property SelectedItem() As Object
        Get
            Return GetValue(SelectedItemProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(SelectedItemProperty, value)
        End Set
    End Property

    Private Shared Sub OnSelectedItemChanged(ByVal source As DependencyObject, _
                                           ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, BrowserWindow).OnSelectedItemChanged()
        End If
    End Sub

    Private Sub bc_SelectedItemChanged(sender As Object, e As RoutedEventArgs) Handles bc.SelectedItemChanged
        Me.SelectedItem = bc.SelectedItem
    End Sub

    Protected Sub OnSelectedItemChanged()
        bc.SelectedItem = Me.SelectedItem
        Dim args As New RoutedEventArgs(BrowserWindow.SelectedItemChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    Public Shadows Custom Event SelectedItemChanged As RoutedEventHandler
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

#End Region

#Region " SelectedIndex Member "

    ''' <summary>
    ''' Default is -1, which matches the DefaultValue attribute. Values are stored boxed, so the
    ''' callback compares them by value: 3 to 3 is equal and is skipped, while 3 to 4 raises.
    ''' </summary>
    Public Shared ReadOnly SelectedIndexProperty As DependencyProperty = _
        DependencyProperty.Register("SelectedIndex", _
                                    GetType(Integer), _
                                    GetType(BrowserWindow), _
                                    New FrameworkPropertyMetadata(-1, _
                                                                  New PropertyChangedCallback(AddressOf OnSelectedIndexChanged)))

    ''' <summary>
    ''' Hidden keeps designer serialization from writing this property out, even though it is
    ''' bindable.
    ''' </summary>
    <Category("Data")> _
    <Bindable(True)>
    <DefaultValue(-1)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property SelectedIndex() As Integer
        Get
            Return GetValue(SelectedIndexProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(SelectedIndexProperty, value)
        End Set
    End Property

    Private Shared Sub OnSelectedIndexChanged(ByVal source As DependencyObject, _
                                           ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, BrowserWindow).OnSelectedIndexChanged()
        End If
    End Sub

    Private Sub bc_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles bc.SelectedIndexChanged
        Me.SelectedIndex = bc.SelectedIndex
    End Sub

    Protected Sub OnSelectedIndexChanged()
        bc.SelectedIndex = Me.SelectedIndex
        Dim args As New RoutedEventArgs(BrowserWindow.SelectedIndexChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    Public Shadows Custom Event SelectedIndexChanged As RoutedEventHandler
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
#End Region

#Region " SelectedValuePath Member "

    ''' <summary>
    ''' Default is an empty string, and it mirrors bc in both directions like SearchText.
    ''' </summary>
    Public Shared ReadOnly SelectedValuePathProperty As DependencyProperty = _
        DependencyProperty.Register("SelectedValuePath", _
                                    GetType(String), _
                                    GetType(BrowserWindow), _
                                    New FrameworkPropertyMetadata("", _
                                                                  New PropertyChangedCallback(AddressOf OnSelectedValuePathChanged)))
    <Category("Data")> _
    <Bindable(True)>
    <DefaultValue("")> _
    Public Property SelectedValuePath() As String
        Get
            Return GetValue(SelectedValuePathProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SelectedValuePathProperty, value)
        End Set
    End Property

    Private Shared Sub OnSelectedValuePathChanged(ByVal source As DependencyObject, _
                                           ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, BrowserWindow).OnSelectedValuePathChanged()
        End If
    End Sub

    Private Sub bc_SelectedValuePathChanged(sender As Object, e As RoutedEventArgs) Handles bc.SelectedValuePathChanged
        Me.SelectedValuePath = bc.SelectedValuePath
    End Sub

    Protected Sub OnSelectedValuePathChanged()
        bc.SelectedValuePath = Me.SelectedValuePath
        Dim args As New RoutedEventArgs(BrowserWindow.SelectedValuePathChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    Public Shadows Custom Event SelectedValuePathChanged As RoutedEventHandler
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

#End Region

#Region " SelectedValue Member "

    ''' <summary>
    ''' Registered read-only, so only code holding this key can store the value. The callback only
    ''' raises the event, since there is nothing to push back into bc.
    ''' </summary>
    Public Shared ReadOnly SelectedValueProperty As DependencyPropertyKey =
        DependencyProperty.RegisterReadOnly("SelectedValue",
                                            GetType(Object),
                                            GetType(BrowserWindow),
                                            New FrameworkPropertyMetadata(Nothing,
                                                                          FrameworkPropertyMetadataOptions.None,
                                                                          New PropertyChangedCallback(AddressOf OnSelectedValueChanged)))
    <Category("Data")> _
    <Bindable(True)>
    Public ReadOnly Property SelectedValue() As Object
        Get
            ' The getter reads bc directly instead of the stored value. The stored copy is set by
            ' bc_SelectedValueChanged and exists to drive the callback and bindings.
            Return bc.SelectedValue
        End Get
    End Property

    Private Shared Sub OnSelectedValueChanged(ByVal source As DependencyObject,
                                           ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, BrowserWindow).OnSelectedValueChanged()
        End If
    End Sub

    Private Sub bc_SelectedValueChanged(sender As Object, e As RoutedEventArgs) Handles bc.SelectedValueChanged
        ' Storing through the key changes the dependency property. That fires
        ' OnSelectedValueChanged when the value differs and updates bindings on SelectedValue.
        Me.SetValue(SelectedValueProperty, bc.SelectedValue)
    End Sub

    ''' <summary>
    ''' There is no write-back to bc here, because the value came from bc.
    ''' </summary>
    Protected Sub OnSelectedValueChanged()
        Dim args As New RoutedEventArgs(BrowserWindow.SelectedValueChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    Public Shadows Custom Event SelectedValueChanged As RoutedEventHandler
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

#End Region

#Region " ItemsSource Member "

    ''' <summary>
    ''' Accepts any IEnumerable, Nothing by default, and binds two-way by default. A change from
    ''' either the window or bc retitles the window.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
        DependencyProperty.Register("ItemsSource",
                                    GetType(System.Collections.IEnumerable),
                                    GetType(BrowserWindow),
                                    New FrameworkPropertyMetadata(Nothing,
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
                                                                  New PropertyChangedCallback(AddressOf OnItemsSourceChanged)))

    <Category("Data")> _
    <Bindable(True)>
    Public Property ItemsSource() As System.Collections.IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(ByVal value As System.Collections.IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Private Shared Sub OnItemsSourceChanged(ByVal source As DependencyObject, _
                                            ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, BrowserWindow).OnItemsSourceChanged()
        End If
    End Sub

    Private Sub bc_ItemsSourceChanged(sender As Object, e As RoutedEventArgs) Handles bc.ItemsSourceChanged
        Me.ItemsSource = bc.ItemsSource
    End Sub

    Protected Sub OnItemsSourceChanged()
        ' Example: when GetTitle returns "Orders", the title becomes "Such Browser - Orders". When
        ' it returns exactly "Such Browser", that text is used alone so the prefix is not doubled.
        Dim tit As String = Ixtelix.Windows.Controls.BrowserControl.GetTitle(Me.ItemsSource)
        If tit = "Such Browser" Then
            Me.Title = tit
        Else
            Me.Title = "Such Browser - " & tit
        End If
        ' The title is set before bc receives the source, and the event is raised last, after both
        ' are updated.
        bc.ItemsSource = Me.ItemsSource
        Dim args As New RoutedEventArgs(BrowserWindow.ItemsSourceChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    Public Shadows Custom Event ItemsSourceChanged As RoutedEventHandler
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

#End Region

#Region " FilterProperty Member "

    ''' <summary>
    ''' Holds a FilterProperty object, Nothing by default, and binds two-way by default. The
    ''' object's own properties can change without replacing it, and that does not fire this
    ''' callback.
    ''' </summary>
    Public Shared ReadOnly FilterPropertyProperty As DependencyProperty =
        DependencyProperty.Register("FilterProperty",
                                    GetType(FilterProperty),
                                    GetType(BrowserWindow),
                                    New FrameworkPropertyMetadata(Nothing,
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
                                                                  New PropertyChangedCallback(AddressOf OnFilterPropertyChanged)))

    Public Property FilterProperty() As FilterProperty
        Get
            Return GetValue(FilterPropertyProperty)
        End Get
        Set(ByVal value As FilterProperty)
            SetValue(FilterPropertyProperty, value)
        End Set
    End Property

    Private Shared Sub OnFilterPropertyChanged(ByVal source As DependencyObject, _
                                            ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            DirectCast(source, BrowserWindow).OnFilterPropertyChanged()
        End If
    End Sub

    Protected Sub OnFilterPropertyChanged()
        ' Unlike the other properties, nothing copies this one back into the window.
        bc.FilterProperty = Me.FilterProperty
        Dim args As New RoutedEventArgs(BrowserWindow.FilterPropertyChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    Public Shadows Custom Event FilterPropertyChanged As RoutedEventHandler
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

#End Region

#Region " Routed Events "

    ''' <summary>
    ''' These events are raised on the window, which is the root of its tree, so bubbling reaches
    ''' handlers attached to the window itself.
    ''' </summary>
    Public Shared ReadOnly SearchTextChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("SearchTextChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserWindow))

    Public Shared ReadOnly UserLoginChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("UserLoginChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserWindow))

    Public Shared ReadOnly SelectedItemChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("SelectedItemChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserWindow))

    Public Shared ReadOnly SelectedIndexChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("SelectedIndexChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserWindow))

    Public Shared ReadOnly SelectedValuePathChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("SelectedValuePathChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserWindow))

    Public Shared ReadOnly SelectedValueChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("SelectedValueChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserWindow))

    Public Shared ReadOnly ItemsSourceChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("ItemsSourceChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserWindow))

    Public Shared ReadOnly FilterPropertyChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("FilterPropertyChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(BrowserWindow))

#End Region

#End Region

    ''' <summary>
    ''' Hands the window to WinStateSaver.Current while it is closing, before it goes away.
    ''' </summary>
    Private Sub BrowserWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Ixtelix.Windows.Tools.WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub

    ''' <summary>
    ''' Initialized fires before Loaded, so WinStateSaver.Current receives the window before it is
    ''' first shown.
    ''' </summary>
    Private Sub BrowserWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub

    ''' <summary>
    ''' Runs once the window has loaded, ending the wait cursor shown while the window was opening.
    ''' </summary>
    Private Sub BrowserWindow_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        Ixtelix.Windows.Tools.UIHelper.RemoveWaitCursor()
    End Sub

End Class
