Imports System.ComponentModel
Imports System.Windows
Imports Ixtelix.Core.Settings

''' <summary>
''' Zeigt den LogText in einem Window an.
''' </summary>
Partial Public Class LogWindow
#Region "Dependency Properties"
  ''' <summary>
  ''' Liste mit Log-Einträgen, es sind nur Einträge erlaubt die die Schnittstelle ILogEntry implementieren.
  ''' </summary>
  Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = _
      DependencyProperty.Register("ItemsSource", GetType(IEnumerable(Of ILogEntry)), GetType(LogWindow), _
      New FrameworkPropertyMetadata(Nothing, _
                                    FrameworkPropertyMetadataOptions.None))
  ''' <summary>
  ''' Info Text der oben Angezeigt werden soll.
  ''' </summary>
  Public Shared ReadOnly InfoTextProperty As DependencyProperty = _
          DependencyProperty.Register("InfoText", GetType(String), GetType(LogWindow), _
    New FrameworkPropertyMetadata(Nothing, _
                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
  ''' <summary>
  ''' Gibt an ob die Infozeile mit Datum, Loglevel und Nummer angezeigt werden sollen.
  ''' </summary>
  Public Shared ReadOnly ShowDetailsProperty As DependencyProperty = _
          DependencyProperty.Register("ShowDetails", GetType(Boolean), GetType(LogWindow), _
    New FrameworkPropertyMetadata(False, _
                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
  ''' <summary>
  ''' Path to log file.
  ''' </summary>
  Public Shared ReadOnly LogFilePathProperty As DependencyProperty = _
      DependencyProperty.Register("LogFilePath", GetType(String), GetType(LogWindow), _
                                  New FrameworkPropertyMetadata(Nothing, _
                                                                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
                                                                New PropertyChangedCallback(AddressOf OnLogFilePathChanged)))
  ''' <summary>
  ''' Ruft den von diesem Element beim Rendern verwendeten Stil ab oder legt ihn fest. 
  ''' </summary>
  Public Shared ReadOnly PrintBtnStyleProperty As DependencyProperty = _
    DependencyProperty.Register("PrintBtnStyle", GetType(Style), GetType(LogWindow), _
                                New FrameworkPropertyMetadata(Nothing, _
                                                              FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
                                                              New PropertyChangedCallback(AddressOf OnPrintBtnStyleChanged)))
  ''' <summary>
  ''' Gibt an ob der Button aktiv ist oder nicht.
  ''' </summary>
  Public Shared ReadOnly PrintBtnIsEnabledProperty As DependencyProperty = _
    DependencyProperty.Register("PrintBtnIsEnabled", GetType(Boolean), GetType(LogWindow), _
                                New FrameworkPropertyMetadata(True, _
                                                              FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
                                                              New PropertyChangedCallback(AddressOf OnPrintBtnIsEnabledChanged)))
  ''' <summary>
  ''' Ruft die Sichtbarkeit der Benutzeroberfläche des Print Buttons ab oder legt Sie fest. 
  ''' </summary>
  Public Shared ReadOnly PrintBtnVisibilityProperty As DependencyProperty = _
    DependencyProperty.Register("PrintBtnVisibility", GetType(Visibility), GetType(LogWindow), _
                                New FrameworkPropertyMetadata(Visibility.Visible, _
                                                              FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
                                                              New PropertyChangedCallback(AddressOf OnPrintBtnVisibilityChanged)))
  ''' <summary>
  ''' Ruft den von diesem Element beim Rendern verwendeten Stil ab oder legt ihn fest. 
  ''' </summary>
  Public Shared ReadOnly CloseBtnStyleProperty As DependencyProperty = _
    DependencyProperty.Register("CloseBtnStyle", GetType(Style), GetType(LogWindow), _
                                New FrameworkPropertyMetadata(Nothing, _
                                                              FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
                                                              New PropertyChangedCallback(AddressOf OnCloseBtnStyleChanged)))

  ''' <summary>
  ''' Routed event raised when LogFilePath changed.
  ''' </summary>
  Public Shared ReadOnly LogFilePathChangedEvent As RoutedEvent = _
    EventManager.RegisterRoutedEvent("LogFilePathChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(LogWindow))

  ''' <summary>
  ''' Liste mit Log-Einträgen, es sind nur Einträge erlaubt die die Schnittstelle ILogEntry implementieren.
  ''' </summary>
  <Description("Liste mit Log-Einträgen, es sind nur Einträge erlaubt die die Schnittstelle ILogEntry implementieren."), _
   Category("Common")> _
  Public Property ItemsSource() As IEnumerable(Of ILogEntry)
    Get
      ' The wrappers only call GetValue and SetValue. Bindings and styles set the value directly,
      ' so any reaction to a change belongs in the change callbacks.
      Return GetValue(ItemsSourceProperty)
    End Get
    Set(ByVal value As IEnumerable(Of ILogEntry))
      SetValue(ItemsSourceProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Info Text der oben Angezeigt werden soll.
  ''' </summary>
  <Description("Info Text der oben Angezeigt werden soll."), _
   Category("Common")> _
   Public Property InfoText() As String
    Get
      Return GetValue(InfoTextProperty)
    End Get
    Set(ByVal value As String)
      SetValue(InfoTextProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Gibt an ob die Infozeile mit Datum, Loglevel und Nummer angezeigt werden sollen.
  ''' </summary>
  <Description("Gibt an ob die Infozeile mit Datum, Loglevel und Nummer angezeigt werden sollen."), _
   Category("Common")> _
  Public Property ShowDetails() As Boolean
    Get
      Return GetValue(ShowDetailsProperty)
    End Get
    Set(ByVal value As Boolean)
      SetValue(ShowDetailsProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Path to log files.
  ''' </summary>
  <Description("Pfad zu der Logdatei dessen Daten angezeigt werden."), _
   Category("Common")> _
    Public Property LogFilePath() As String
    Get
      Return GetValue(LogFilePathProperty)
    End Get
    Set(ByVal value As String)
      SetValue(LogFilePathProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Ruft den von diesem Element beim Rendern verwendeten Stil ab oder legt ihn fest. 
  ''' </summary>
  <Description("Ruft den von diesem Element beim Rendern verwendeten Stil ab oder legt ihn fest."), _
   Category("Common")> _
  Public Property PrintBtnStyle() As Style
    Get
      Return GetValue(PrintBtnStyleProperty)
    End Get
    Set(ByVal value As Style)
      SetValue(PrintBtnStyleProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Gibt an ob der Button aktiv ist oder nicht.
  ''' </summary>
  <Description("Gibt an ob der Button aktiv ist oder nicht."), _
   Category("Common")> _
  Public Property PrintBtnIsEnabled() As Boolean
    Get
      Return GetValue(PrintBtnIsEnabledProperty)
    End Get
    Set(ByVal value As Boolean)
      SetValue(PrintBtnIsEnabledProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Ruft die Sichtbarkeit der Benutzeroberfläche des Print Buttons ab oder legt Sie fest. 
  ''' </summary>
  <Description("Ruft die Sichtbarkeit der Benutzeroberfläche des Print Buttons ab oder legt Sie fest."), _
   Category("Common")> _
  Public Property PrintBtnVisibility() As Visibility
    Get
      Return GetValue(PrintBtnVisibilityProperty)
    End Get
    Set(ByVal value As Visibility)
      SetValue(PrintBtnVisibilityProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Ruft den von diesem Element beim Rendern verwendeten Stil ab oder legt ihn fest. 
  ''' </summary>
  <Description("Ruft den von diesem Element beim Rendern verwendeten Stil ab oder legt ihn fest."), _
   Category("Common")> _
  Public Property CloseBtnStyle() As Style
    Get
      Return GetValue(CloseBtnStyleProperty)
    End Get
    Set(ByVal value As Style)
      SetValue(CloseBtnStyleProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Called when LogFilePath changed.
  ''' </summary>
  Private Shared Sub OnLogFilePathChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    ' Only a real change is pushed to ctrlLog and announced. When a path copied back from ctrlLog
    ' is already in place, the round trip ends here.
    If Not Object.Equals(e.OldValue, e.NewValue) Then
      CType(source, LogWindow).OnLogFilePathChanged()
    End If
  End Sub

  ''' <summary>
  ''' Called when PrintBtnStyle changed.
  ''' </summary>
  Private Shared Sub OnPrintBtnStyleChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    If Not Object.Equals(e.OldValue, e.NewValue) Then
      ' The window only mirrors this setting, because ctrlLog owns the print button. Defaults are
      ' never forwarded, since WPF raises no callback for an untouched default, so ctrlLog keeps
      ' its own value until this property is set.
      CType(source, LogWindow).ctrlLog.PrintBtnStyle = CType(e.NewValue, Style)
    End If
  End Sub

  ''' <summary>
  ''' Called when PrintBtnIsEnabled changed.
  ''' </summary>
  Private Shared Sub OnPrintBtnIsEnabledChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    If Not Object.Equals(e.OldValue, e.NewValue) Then
      ' Forwarded like PrintBtnStyle; leaving it at the default True never reaches ctrlLog.
      CType(source, LogWindow).ctrlLog.PrintBtnIsEnabled = CBool(e.NewValue)
    End If
  End Sub

  ''' <summary>
  ''' Called when PrintBtnVisibility changed.
  ''' </summary>
  Private Shared Sub OnPrintBtnVisibilityChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    If Not Object.Equals(e.OldValue, e.NewValue) Then
      ' Forwarded like PrintBtnStyle; the default Visible is never pushed.
      CType(source, LogWindow).ctrlLog.PrintBtnVisibility = CType(e.NewValue, Visibility)
    End If
  End Sub

  ''' <summary>
  ''' Called when CloseBtnStyle changed.
  ''' </summary>
  Private Shared Sub OnCloseBtnStyleChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    If Not Object.Equals(e.OldValue, e.NewValue) Then
      Dim logWin = CType(source, LogWindow)
      ' cmdClose belongs to the window itself, so the style is applied directly rather than
      ' forwarded.
      logWin.cmdClose.Style = CType(e.NewValue, Style)
      ' Clearing the style falls back to DefaultCloseButtonStyle. CloseBtnStyle itself stays
      ' Nothing, so the window property and the button's actual style can differ.
      If logWin.cmdClose.Style Is Nothing Then
        Try
          ' FindResource searches the element tree and application resources, and throws when the
          ' key is missing. The Catch below then leaves the button on its implicit style.
          Dim tmpStyle As Style = TryCast(logWin.FindResource("DefaultCloseButtonStyle"), Style)
          If tmpStyle IsNot Nothing Then
            logWin.cmdClose.Style = tmpStyle
          End If
        Catch ex As ResourceReferenceKeyNotFoundException

        End Try
      End If
    End If
  End Sub

#End Region

  ''' <summary>
  ''' Constructor
  ''' </summary>
  Public Sub New()
    InitializeComponent()
  End Sub

#Region "Events"
  ''' <summary>
  ''' Called when the window is loaded.
  ''' </summary>
  Private Sub LogWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
    ' Resources from parents and the application are reachable once the window is loaded.
    ' TryFindResource returns Nothing instead of throwing, which leaves the property Nothing and
    ' raises no callback.
    If Me.CloseBtnStyle Is Nothing Then
      ' This is set through the property so the change callback applies it to cmdClose and callers
      ' can read it back.
      Me.CloseBtnStyle = CType(Me.TryFindResource("DefaultCloseButtonStyle"), Style)
    End If
  End Sub

  ''' <summary>
  ''' Called when underlying LogControl LogFilePath changed.
  ''' </summary>
  Private Sub ctrlLog_LogFilePathChanged(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ctrlLog.LogFilePathChanged
    ' Only ctrlLog's own change is copied. Assigning LogFilePath pushes the same path back to
    ' ctrlLog and raises this window's LogFilePathChanged.
    If (sender Is Me.ctrlLog) Then
      Me.LogFilePath = Me.ctrlLog.LogFilePath
    End If
  End Sub

  ''' <summary>
  ''' Called when close button is clicked.
  ''' </summary>
  Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdClose.Click
    Me.Close()
  End Sub

  Private Sub LogWindow_Initialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Initialized
    ' Initialized runs before the window is shown, so the restored position applies without a
    ' visible move.
    WindowPosition.LoadFromSettings(Me)
  End Sub

  Private Sub LogWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
    ' This handler does not check e.Cancel, so the position is saved even when the close is
    ' cancelled.
    WindowPosition.SaveToSettings(Me)
  End Sub

  ''' <summary>
  ''' ctrlLog is updated before the event is raised, so handlers already find the new path there. An
  ''' override that skips the base call leaves ctrlLog on the old path and raises no event.
  ''' </summary>
  Protected Overridable Sub OnLogFilePathChanged()
    Me.ctrlLog.LogFilePath = Me.LogFilePath
    Dim e As New RoutedEventArgs(LogFilePathChangedEvent)
    MyBase.RaiseEvent(e)
  End Sub

  ''' <summary>
  ''' Raised when LogFilePath changed.
  ''' </summary>
  Public Custom Event LogFilePathChanged As RoutedEventHandler
    AddHandler(ByVal value As RoutedEventHandler)
      Me.AddHandler(LogFilePathChangedEvent, value)
    End AddHandler
    RemoveHandler(ByVal value As RoutedEventHandler)
      Me.RemoveHandler(LogFilePathChangedEvent, value)
    End RemoveHandler
    RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
      ' The sender argument is ignored; the routed event's source is always this window.
      MyBase.RaiseEvent(e)
    End RaiseEvent
  End Event
#End Region

End Class
