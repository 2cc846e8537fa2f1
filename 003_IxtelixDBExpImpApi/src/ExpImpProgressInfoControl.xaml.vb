' WPF user control that shows a main progress bar and a sub progress bar, each with a message and
' a progress text, together with a cancel button. Assigning an ExpImpProgressInfo object copies
' its fields onto the named child elements created by InitializeComponent. Negative numbers and
' blank strings in that object leave the current display unchanged. Each remaining dependency
' property forwards its value to one child element from its change callback. The
' ExpImpProgressInfo and the two hide properties each raise a bubbling routed event once their
' update is done, so ancestors can react after the children already show the new state.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports Ixtelix.Data.ExportImportCore
Imports Ixtelix.Windows.Controls

Public Class ExpImpProgressInfoControl

    '------------------------------------------------------------------------------
    Public Sub New()
        InitializeComponent()
    End Sub

    '------------------------------------------------------------------------------
    Public Property ExpImpProgressInfo As ExpImpProgressInfo
        Get
            ' GetValue returns Object; it is cast implicitly to the property type.
            Return GetValue(ExpImpProgressInfoProperty)
        End Get
        Set(value As ExpImpProgressInfo)
            SetValue(ExpImpProgressInfoProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The default is Nothing, so the callback, and with it the reset branch, runs only after a
    ''' value has been assigned.
    ''' </summary>
    Public Shared ReadOnly ExpImpProgressInfoProperty As DependencyProperty = DependencyProperty.Register("ExpImpProgressInfo", GetType(ExpImpProgressInfo), GetType(ExpImpProgressInfoControl), New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnExpImpProgressInfoChanged)))
    Private Shared Sub OnExpImpProgressInfoChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The callback acts only when the new value differs by Equals. Assigning the same instance
        ' again, or one that Equals the current one, does not refresh the display, so changed
        ' fields show up only when a different object is set.
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, ExpImpProgressInfoControl).OnExpImpProgressInfoChanged()
        End If
    End Sub
    ''' <summary>
    ''' Copies the progress snapshot onto the child controls, or resets them to defaults when the
    ''' snapshot is Nothing, and then raises ExpImpProgressInfoChanged.
    ''' </summary>
    Protected Overridable Sub OnExpImpProgressInfoChanged()
        If Me.ExpImpProgressInfo IsNot Nothing Then
            ' A blank message keeps the text that is already shown instead of clearing it.
            If Not String.IsNullOrWhiteSpace(Me.ExpImpProgressInfo.Message) Then
                Me.tbMessage.Text = Me.ExpImpProgressInfo.Message
            End If
            ' -1 means no change. For example, Value 5 sets the bar to 5, while Value -1 leaves
            ' the previous position in place.
            If Me.ExpImpProgressInfo.Value > -1 Then
                Me.pb.Value = Me.ExpImpProgressInfo.Value
            End If
            ' Indeterminate mode always clears the progress text. In determinate mode a blank
            ' ProgressText keeps the previous text, so text cleared during an indeterminate phase
            ' stays empty until a non-blank text arrives.
            If Me.ExpImpProgressInfo.IsIndeterminate Then
                Me.tbProgressText.Text = ""
            ElseIf Not String.IsNullOrWhiteSpace(Me.ExpImpProgressInfo.ProgressText) Then
                Me.tbProgressText.Text = Me.ExpImpProgressInfo.ProgressText
            End If
            ' Maximum and Minimum follow the same rule: a value of -1 or less keeps the bar's
            ' current bound.
            If Me.ExpImpProgressInfo.Maximum > -1 Then
                Me.pb.Maximum = Me.ExpImpProgressInfo.Maximum
            End If
            If Me.ExpImpProgressInfo.Minimum > -1 Then
                Me.pb.Minimum = Me.ExpImpProgressInfo.Minimum
            End If
            ' IsIndeterminate is copied unconditionally, unlike the numeric fields.
            Me.pb.IsIndeterminate = Me.ExpImpProgressInfo.IsIndeterminate

            ' The sub bar follows the same rules as the main bar: blank text and values of -1 or
            ' less leave the current display as it is.
            If Not String.IsNullOrWhiteSpace(Me.ExpImpProgressInfo.SubMessage) Then
                Me.tbSubMessage.Text = Me.ExpImpProgressInfo.SubMessage
            End If
            If Me.ExpImpProgressInfo.SubValue > -1 Then
                Me.pbSub.Value = Me.ExpImpProgressInfo.SubValue
            End If
            If Me.ExpImpProgressInfo.SubIsIndeterminate Then
                Me.tbSubProgressText.Text = ""
            ElseIf Not String.IsNullOrWhiteSpace(Me.ExpImpProgressInfo.SubProgressText) Then
                Me.tbSubProgressText.Text = Me.ExpImpProgressInfo.SubProgressText
            End If
            If Me.ExpImpProgressInfo.SubMaximum > -1 Then
                Me.pbSub.Maximum = Me.ExpImpProgressInfo.SubMaximum
            End If
            If Me.ExpImpProgressInfo.SubMinimum > -1 Then
                Me.pbSub.Minimum = Me.ExpImpProgressInfo.SubMinimum
            End If
            Me.pbSub.IsIndeterminate = Me.ExpImpProgressInfo.SubIsIndeterminate

            ' This sets the dependency property rather than the button directly, so the change
            ' goes through OnCancelBtnIsEnabledChanged. Because the property binds two-way by
            ' default, the value also flows back to a two-way bound source.
            Me.CancelBtnIsEnabled = Not Me.ExpImpProgressInfo.CancelBtnIsDisabled
        Else

            ' With no snapshot both bars return to an empty determinate state with range 0 to 1
            ' and value 0, and the cancel button is enabled again.
            Me.tbMessage.Text = ""
            Me.pb.Value = 0
            Me.tbProgressText.Text = ""
            Me.pb.Maximum = 1
            Me.pb.Minimum = 0
            Me.pb.IsIndeterminate = False

            Me.tbSubMessage.Text = ""
            Me.pbSub.Value = 0
            Me.tbSubProgressText.Text = ""
            Me.pbSub.Maximum = 1
            Me.pbSub.Minimum = 0
            Me.pbSub.IsIndeterminate = False

            Me.CancelBtnIsEnabled = True
        End If

        ' The event is raised after every child update, on both the null and the non-null path, so
        ' handlers see the final state.
        Dim newEventArgs = New RoutedEventArgs(ExpImpProgressInfoChangedEvent)
        Me.RaiseEvent(newEventArgs)

    End Sub
    ''' <summary>
    ''' The add and remove accessors forward to the routed event system, so subscribing in code and
    ''' in XAML both attach to ExpImpProgressInfoChangedEvent.
    ''' </summary>
    Public Custom Event ExpImpProgressInfoChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(ExpImpProgressInfoChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(ExpImpProgressInfoChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event
    ''' <summary>
    ''' Bubble routing sends the event from this control up through its ancestors in the element
    ''' tree.
    ''' </summary>
    Public Shared ReadOnly ExpImpProgressInfoChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ExpImpProgressInfoChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ExpImpProgressInfoControl))

    '------------------------------------------------------------------------------
    Public Property ProgressBarIsHidden As Boolean
        Get
            Return GetValue(ProgressBarIsHiddenProperty)
        End Get
        Set(value As Boolean)
            SetValue(ProgressBarIsHiddenProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Binds two-way by default and starts as False. The callback runs only on a real change, so
    ''' the bar keeps its XAML visibility until the property is first set to True.
    ''' </summary>
    Public Shared ReadOnly ProgressBarIsHiddenProperty As DependencyProperty = DependencyProperty.Register("ProgressBarIsHidden", GetType(Boolean), GetType(ExpImpProgressInfoControl), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnProgressBarIsHiddenChanged)))
    Private Shared Sub OnProgressBarIsHiddenChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, ExpImpProgressInfoControl).OnProgressBarIsHiddenChanged()
        End If
    End Sub
    ''' <summary>
    ''' Hidden rather than Collapsed keeps the bar's layout space, so the surrounding texts do not
    ''' move. Only the bar is affected; its message and progress text stay visible.
    ''' </summary>
    Protected Overridable Sub OnProgressBarIsHiddenChanged()
        If Me.ProgressBarIsHidden Then
            Me.pb.Visibility = Visibility.Hidden
        Else
            Me.pb.Visibility = Visibility.Visible
        End If

        Dim newEventArgs = New RoutedEventArgs(ProgressBarIsHiddenChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub
    Public Custom Event ProgressBarIsHiddenChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(ProgressBarIsHiddenChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(ProgressBarIsHiddenChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event
    Public Shared ReadOnly ProgressBarIsHiddenChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ProgressBarIsHiddenChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ExpImpProgressInfoControl))


    '------------------------------------------------------------------------------
    Public Property SubProgressBarIsHidden As Boolean
        Get
            Return GetValue(SubProgressBarIsHiddenProperty)
        End Get
        Set(value As Boolean)
            SetValue(SubProgressBarIsHiddenProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Same pattern as ProgressBarIsHidden, applied to pbSub.
    ''' </summary>
    Public Shared ReadOnly SubProgressBarIsHiddenProperty As DependencyProperty = DependencyProperty.Register("SubProgressBarIsHidden", GetType(Boolean), GetType(ExpImpProgressInfoControl), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnSubProgressBarIsHiddenChanged)))
    Private Shared Sub OnSubProgressBarIsHiddenChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, ExpImpProgressInfoControl).OnSubProgressBarIsHiddenChanged()
        End If
    End Sub
    Protected Overridable Sub OnSubProgressBarIsHiddenChanged()
        ' Hidden keeps the sub bar's layout space reserved.
        If Me.SubProgressBarIsHidden Then
            Me.pbSub.Visibility = Visibility.Hidden
        Else
            Me.pbSub.Visibility = Visibility.Visible
        End If

        Dim newEventArgs = New RoutedEventArgs(SubProgressBarIsHiddenChangedEvent)
        Me.RaiseEvent(newEventArgs)
    End Sub
    Public Custom Event SubProgressBarIsHiddenChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(SubProgressBarIsHiddenChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(SubProgressBarIsHiddenChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event
    Public Shared ReadOnly SubProgressBarIsHiddenChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SubProgressBarIsHiddenChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ExpImpProgressInfoControl))


#Region "Cancel Button"
    '------------------------------------------------------------------------------
    <ComponentModel.Description("The text displayed on the button."),
     ComponentModel.Category("Common")>
    Public Property CancelBtnText As String
        Get
            Return GetValue(CancelBtnTextProperty)
        End Get
        Set(value As String)
            SetValue(CancelBtnTextProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The default is Nothing, so the button keeps the content given in XAML until a different text
    ''' is assigned.
    ''' </summary>
    Public Shared ReadOnly CancelBtnTextProperty As DependencyProperty = DependencyProperty.Register("CancelBtnText", GetType(String), GetType(ExpImpProgressInfoControl), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnCancelBtnTextChanged)))
    Private Shared Sub OnCancelBtnTextChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            ' The text is written to the button's Content and replaces anything else placed there.
            CType(source, ExpImpProgressInfoControl).ibtCancel.Content = CStr(e.NewValue)
        End If
    End Sub

    '------------------------------------------------------------------------------
    <ComponentModel.Description("Ruft ab oder legt fest, der Befehl aufgerufen wird, wenn diese Taste gedrückt wird."),
     ComponentModel.Category("Common")>
    Public Property CancelBtnCommand As ICommand
        Get
            Return GetValue(CancelBtnCommandProperty)
        End Get
        Set(value As ICommand)
            SetValue(CancelBtnCommandProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CancelBtnCommandProperty As DependencyProperty = DependencyProperty.Register("CancelBtnCommand", GetType(ICommand), GetType(ExpImpProgressInfoControl), New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnCancelBtnCommandChanged)))
    Private Shared Sub OnCancelBtnCommandChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            ' The command's CanExecute can still disable the button on its own, whatever
            ' CancelBtnIsEnabled is set to.
            CType(source, ExpImpProgressInfoControl).ibtCancel.Command = CType(e.NewValue, ICommand)
        End If
    End Sub

    '------------------------------------------------------------------------------
    <ComponentModel.Description("Ruft ab oder legt den Parameter für die Übergabe an die System.Windows.Controls.Primitives.ButtonBase.Command Eigenschaft."),
     ComponentModel.Category("Common")>
    Public Property CancelBtnCommandParameter As Object
        Get
            Return GetValue(CancelBtnCommandParameterProperty)
        End Get
        Set(value As Object)
            SetValue(CancelBtnCommandParameterProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CancelBtnCommandParameterProperty As DependencyProperty = DependencyProperty.Register("CancelBtnCommandParameter", GetType(Object), GetType(ExpImpProgressInfoControl), New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnCancelBtnCommandParameterChanged)))
    Private Shared Sub OnCancelBtnCommandParameterChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            ' The parameter goes to the button unchanged and reaches the command's CanExecute and
            ' Execute.
            CType(source, ExpImpProgressInfoControl).ibtCancel.CommandParameter = e.NewValue
        End If
    End Sub

    '------------------------------------------------------------------------------
    <ComponentModel.Description("Ruft den von diesem Element beim Rendern verwendeten Stil ab oder legt ihn fest."),
     ComponentModel.Category("Common")>
    Public Property CancelBtnStyle As Style
        Get
            Return GetValue(CancelBtnStyleProperty)
        End Get
        Set(value As Style)
            SetValue(CancelBtnStyleProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CancelBtnStyleProperty As DependencyProperty = DependencyProperty.Register("CancelBtnStyle", GetType(Style), GetType(ExpImpProgressInfoControl), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnCancelBtnStyleChanged)))
    Private Shared Sub OnCancelBtnStyleChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            ' Assigning Nothing here removes the style that was set locally on the button.
            CType(source, ExpImpProgressInfoControl).ibtCancel.Style = CType(e.NewValue, Style)
        End If
    End Sub

    '------------------------------------------------------------------------------
    <ComponentModel.Description("Gibt an ob der Button aktiv ist oder nicht."),
     ComponentModel.Category("Common")>
    Public Property CancelBtnIsEnabled As Boolean
        Get
            Return GetValue(CancelBtnIsEnabledProperty)
        End Get
        Set(value As Boolean)
            SetValue(CancelBtnIsEnabledProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The default is True and the callback runs only on change, so the button's own IsEnabled
    ''' applies until this property is first set to False. OnExpImpProgressInfoChanged also writes
    ''' this property.
    ''' </summary>
    Public Shared ReadOnly CancelBtnIsEnabledProperty As DependencyProperty = DependencyProperty.Register("CancelBtnIsEnabled", GetType(Boolean), GetType(ExpImpProgressInfoControl), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnCancelBtnIsEnabledChanged)))
    Private Shared Sub OnCancelBtnIsEnabledChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            ' CBool is safe here because the property is registered as Boolean, so NewValue is
            ' always a boxed Boolean.
            CType(source, ExpImpProgressInfoControl).ibtCancel.IsEnabled = CBool(e.NewValue)
        End If
    End Sub

    '------------------------------------------------------------------------------
    <ComponentModel.Description("Ruft die Sichtbarkeit der Benutzeroberfläche des Cancel Buttons ab oder legt Sie fest."),
     ComponentModel.Category("Common")>
    Public Property CancelBtnVisibility As Visibility
        Get
            Return GetValue(CancelBtnVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(CancelBtnVisibilityProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The default is Visible. Setting Collapsed frees the button's layout space, while Hidden
    ''' keeps it reserved.
    ''' </summary>
    Public Shared ReadOnly CancelBtnVisibilityProperty As DependencyProperty = DependencyProperty.Register("CancelBtnVisibility", GetType(Visibility), GetType(ExpImpProgressInfoControl), New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnCancelBtnVisibilityChanged)))
    Private Shared Sub OnCancelBtnVisibilityChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Equals(e.OldValue, e.NewValue) Then
            CType(source, ExpImpProgressInfoControl).ibtCancel.Visibility = CType(e.NewValue, Visibility)
        End If
    End Sub

#End Region

End Class
