' A WPF user control that exposes selection state, a font setting, two background brushes and a
' type-name string as dependency properties. A change to the background, font or selection values
' goes through a shared static callback, which forwards to an instance method only when the old
' and new values differ. That method raises a bubbling routed event, which the custom CLR events
' wrap for ordinary AddHandler/RemoveHandler use. Separately, every non-null DataContext
' assignment rewrites TypeString with the bound object's runtime type name. The shared default
' font object must exist before the FontInfo property is registered.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Markup

Partial Public Class EventItemControl
    Inherits UserControl

    ''' <summary>
    ''' Shared initializers run in declaration order, so this field must stay above the
    ''' FontInfoProperty registration; otherwise that registration would read Nothing as its
    ''' default. Every control that never sets FontInfo returns this one shared object, built from
    ''' the Segoe UI family and 10.
    ''' </summary>
    Private Shared _DefaultFontInfo As New Ixtelix.Windows.Tools.FontInfo(New FontFamily("Segoe UI"), 10)
    Public Shared ReadOnly Property DefaultFontInfo As Ixtelix.Windows.Tools.FontInfo
        Get
            Return _DefaultFontInfo
        End Get
    End Property

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    ''' <summary>
    ''' Each registration builds its own black brush as the metadata default, and all instances
    ''' share it until they assign their own value.
    ''' </summary>
    Public Shared ReadOnly DefaultBackgroundColorProperty As DependencyProperty = DependencyProperty.Register("DefaultBackgroundColor", GetType(SolidColorBrush), GetType(EventItemControl), New FrameworkPropertyMetadata(New SolidColorBrush(Colors.Black), FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnDefaultBackgroundColorChanged)))
    Public Shared ReadOnly FontInfoProperty As DependencyProperty = DependencyProperty.Register("FontInfo", GetType(Ixtelix.Windows.Tools.FontInfo), GetType(EventItemControl), New FrameworkPropertyMetadata(DefaultFontInfo, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnFontInfoChanged)))
    ''' <summary>
    ''' IsSelected starts False, and its CLR setter is Friend, so only code in this assembly can
    ''' change it through the property wrapper.
    ''' </summary>
    Public Shared ReadOnly IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(EventItemControl), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnIsSelectedChanged)))
    Public Shared ReadOnly BackgroundColorProperty As DependencyProperty = DependencyProperty.Register("BackgroundColor", GetType(SolidColorBrush), GetType(EventItemControl), New FrameworkPropertyMetadata(New SolidColorBrush(Colors.Black), FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnBackgroundColorChanged)))
    ''' <summary>
    ''' TypeString has no change callback and no routed event, and its private setter is used only
    ''' by the DataContextChanged handler below.
    ''' </summary>
    Public Shared ReadOnly TypeStringProperty As DependencyProperty = DependencyProperty.Register("TypeString", GetType(String), GetType(EventItemControl), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))

    ''' <summary>
    ''' Bubbling routing lets any ancestor element handle these changes for all contained items with
    ''' one class-level or instance handler, without subscribing to each item.
    ''' </summary>
    Public Shared ReadOnly FontInfoChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("FontInfoChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventItemControl))
    Public Shared ReadOnly DefaultBackgroundColorChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("DefaultBackgroundColorChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventItemControl))
    Public Shared ReadOnly BackgroundColorChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("BackgroundColorChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventItemControl))
    Public Shared ReadOnly IsSelectedChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("IsSelectedChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EventItemControl))

    ''' <summary>
    ''' The getter casts the stored value straight back to SolidColorBrush, and the Friend setter
    ''' keeps assignment inside this assembly.
    ''' </summary>
    Public Property DefaultBackgroundColor As SolidColorBrush
        Get
            Return DirectCast(GetValue(DefaultBackgroundColorProperty), SolidColorBrush)
        End Get
        Friend Set(ByVal value As SolidColorBrush)
            SetValue(DefaultBackgroundColorProperty, value)
        End Set
    End Property

    Public Property FontInfo As Ixtelix.Windows.Tools.FontInfo
        Get
            Return DirectCast(GetValue(FontInfoProperty), Ixtelix.Windows.Tools.FontInfo)
        End Get
        Set(ByVal value As Ixtelix.Windows.Tools.FontInfo)
            SetValue(FontInfoProperty, value)
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return CBool(GetValue(IsSelectedProperty))
        End Get
        Friend Set(ByVal value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Public Property BackgroundColor As SolidColorBrush
        Get
            Return DirectCast(GetValue(BackgroundColorProperty), SolidColorBrush)
        End Get
        Set(ByVal value As SolidColorBrush)
            SetValue(BackgroundColorProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Read-only to outside code, because the value is derived from DataContext rather than
    ''' supplied.
    ''' </summary>
    Public Property TypeString As String
        Get
            Return CStr(GetValue(TypeStringProperty))
        End Get
        Private Set(ByVal value As String)
            SetValue(TypeStringProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' WPF invokes this shared callback with the object whose value changed. The Object.Equals
    ''' guard suppresses the routed event when the old and new values compare equal, so a set that
    ''' does not change the value notifies nobody.
    ''' </summary>
    Private Shared Sub OnIsSelectedChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, EventItemControl).OnIsSelectedChanged()
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the IsSelected callback, forwarding to the instance method that raises
    ''' DefaultBackgroundColorChanged.
    ''' </summary>
    Private Shared Sub OnDefaultBackgroundColorChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, EventItemControl).OnDefaultBackgroundColorChanged()
        End If
    End Sub

    ''' <summary>
    ''' Forwards real BackgroundColor changes to the instance method, which raises
    ''' BackgroundColorChangedEvent.
    ''' </summary>
    Private Shared Sub OnBackgroundColorChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, EventItemControl).OnBackgroundColorChanged()
        End If
    End Sub

    ''' <summary>
    ''' Forwards real FontInfo changes; replacing the FontInfo object with one that compares equal
    ''' raises nothing.
    ''' </summary>
    Private Shared Sub OnFontInfoChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            CType(source, EventItemControl).OnFontInfoChanged()
        End If
    End Sub

    ''' <summary>
    ''' Only a non-null DataContext updates TypeString, so clearing the DataContext leaves the
    ''' previous name in place. Type.Name omits the namespace, so a List(Of Integer) yields
    ''' "List`1".
    ''' </summary>
    Private Sub EventItemControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If Me.DataContext IsNot Nothing Then
            Me.TypeString = Me.DataContext.GetType.Name
        End If

    End Sub

    ''' <summary>
    ''' A fresh RoutedEventArgs is created on each change, and RaiseEvent sets its Source to this
    ''' control before the event bubbles.
    ''' </summary>
    Protected Sub OnFontInfoChanged()

        Dim args As New RoutedEventArgs(EventItemControl.FontInfoChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    ''' <summary>
    ''' When FontInfo Changed
    ''' </summary>
    Public Custom Event FontInfoChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Subscriptions are stored against the routed event, so CLR-event handlers and XAML
            ' handlers for FontInfoChanged share one list.
            Me.AddHandler(FontInfoChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(FontInfoChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' The sender argument is ignored, because the routed event identity and source travel
            ' in the args.
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised only through the shared callback after a real DefaultBackgroundColor change.
    ''' </summary>
    Protected Sub OnDefaultBackgroundColorChanged()

        Dim args As New RoutedEventArgs(EventItemControl.DefaultBackgroundColorChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    ''' <summary>
    ''' When DefaultBackgroundColor Changed
    ''' </summary>
    Public Custom Event DefaultBackgroundColorChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(DefaultBackgroundColorChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(DefaultBackgroundColorChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised only after the shared callback confirms that BackgroundColor actually changed.
    ''' </summary>
    Protected Sub OnBackgroundColorChanged()

        Dim args As New RoutedEventArgs(EventItemControl.BackgroundColorChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    ''' <summary>
    ''' When BackgroundColor Changed
    ''' </summary>
    Public Custom Event BackgroundColorChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(BackgroundColorChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(BackgroundColorChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised when IsSelected flips between True and False, because equal Boolean values are
    ''' filtered out first.
    ''' </summary>
    Protected Sub OnIsSelectedChanged()

        Dim args As New RoutedEventArgs(EventItemControl.IsSelectedChangedEvent)
        Me.RaiseEvent(args)
    End Sub

    ''' <summary>
    ''' When IsSelected Changed
    ''' </summary>
    Public Custom Event IsSelectedChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            ' Routes IsSelectedChanged subscriptions into the routed-event store, matching the
            ' other three custom events.
            Me.AddHandler(IsSelectedChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(IsSelectedChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event


End Class
