' A WPF DataGrid subclass that stores and restores its column layout through
' WinStateSaver.Current. It saves when ItemsSource is replaced (passing the old source), when the
' control is unloaded, and when its parent window is closing; it loads after each change of
' ItemsSource. Every save, load and create call receives the DgNameHasPriority flag. The cached
' DataGridSetting is dropped on each source change and rebuilt lazily on next access. Changing
' DgNameHasPriority raises a bubbling routed event.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Provides a mechanism for preserving and restoring the DataGrid's Column Order as well as Widths.
''' </summary>
Public Class DataGridWithColStateSaver
  Inherits DataGrid

#Region " DependencyProperties "

  ''' <summary>
  ''' Registers the property with a default of False, two-way binding by default, and a change
  ''' callback that raises DgNameHasPriorityChanged.
  ''' </summary>
  Public Shared ReadOnly DgNameHasPriorityProperty As DependencyProperty = DependencyProperty.Register("DgNameHasPriority", GetType(Boolean),
                                                   GetType(DataGridWithColStateSaver), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnDgNameHasPriorityChanged))
#End Region

#Region " Constructors "

  Sub New()
  End Sub

#End Region

#Region " Properties "

  <Category("Other")>
  <Bindable(True)>
  <DefaultValue(False)>
  Public Property DgNameHasPriority As Boolean
    Get
      Return CBool(GetValue(DgNameHasPriorityProperty))
    End Get
    Set(value As Boolean)
      SetValue(DgNameHasPriorityProperty, value)
    End Set
  End Property

  Private Shared Sub OnDgNameHasPriorityChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    ' Only a real change is forwarded to the instance, so setting the same value raises no routed
    ' event.
    If Object.Equals(e.OldValue, e.NewValue) Then Return
    CType(source, DataGridWithColStateSaver).OnDgNameHasPriorityChanged()
  End Sub

  ''' <summary>
  ''' Cache for the grid's setting; Nothing means it is rebuilt on the next read of DataGridSetting.
  ''' </summary>
  Private _DataGridSetting As DataGridSetting
  Protected ReadOnly Property DataGridSetting As DataGridSetting
    Get
      If _DataGridSetting Is Nothing Then InitDgSetting()
      Return _DataGridSetting
    End Get
  End Property

  Private Sub InitDgSetting()
    ' Uses the loaded setting when the load returns one, and otherwise falls back to creating a
    ' new one.
    _DataGridSetting = If(WinStateSaver.Current.LoadDataGridSetting(Me, DgNameHasPriority, Nothing),
                          WinStateSaver.Current.CreateDataGridSetting(Me, DgNameHasPriority, Nothing))
  End Sub

#End Region

#Region " Event Methods "

  ''' <summary>
  ''' The order matters: the layout is saved under the old source before the cache is cleared, and
  ''' only then is the layout for the new source loaded. The base call runs in every case, even when
  ''' the source did not change.
  ''' </summary>
  Protected Overrides Sub OnItemsSourceChanged(oldValue As System.Collections.IEnumerable, newValue As System.Collections.IEnumerable)
    If Not Object.Equals(oldValue, newValue) Then

      ' On the first assignment there is no previous source, so nothing is saved.
      If oldValue IsNot Nothing Then SaveDgSettings(oldValue)

      _DataGridSetting = Nothing

      LoadDgSettings()

    End If

    MyBase.OnItemsSourceChanged(oldValue, newValue)
  End Sub

  ''' <summary>
  ''' Called without an argument from Unloaded and Closing, so oldItemsSource is then Nothing.
  ''' </summary>
  Private Sub SaveDgSettings(Optional ByVal oldItemsSource As System.Collections.IEnumerable = Nothing)
    WinStateSaver.Current.SetDataGridSettings(Me, DgNameHasPriority, oldItemsSource)
  End Sub

  Private Sub LoadDgSettings()
    WinStateSaver.Current.GetDataGridSettings(Me, DgNameHasPriority, Nothing)
  End Sub

  Private Sub DataGridWithColStateSaver_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
    SaveDgSettings()
  End Sub

  Private Sub DataGridWithColStateSaver_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
    ' If no parent window is found at initialization, no Closing handler is attached and only
    ' Unloaded triggers a save.
    Dim parWin As Window = UIHelper.GetWindow(Me)
    If parWin Is Nothing Then Return

    ' A weak event subscription lets the window raise Closing without holding a strong reference
    ' to this grid.
    WeakEventManager(Of Window, CancelEventArgs).AddHandler(parWin, "Closing", AddressOf Win_Closing)
  End Sub

  Private Sub Win_Closing(sender As Object, e As CancelEventArgs)
    SaveDgSettings()

    ' The handler detaches itself after saving. This happens even if the close is later cancelled,
    ' so a second close attempt does not save through this path.
    Dim parWin As Window = UIHelper.GetWindow(Me)
    If parWin Is Nothing Then Return

    WeakEventManager(Of Window, CancelEventArgs).RemoveHandler(parWin, "Closing", AddressOf Win_Closing)
  End Sub

#End Region

#Region " RoutedEvents "

  Protected Sub OnDgNameHasPriorityChanged()
    Me.RaiseEvent(New RoutedEventArgs(DgNameHasPriorityChangedEvent))
  End Sub

  ''' <summary>
  ''' A bubbling event, so containers above the grid can handle a change of DgNameHasPriority.
  ''' </summary>
  Public Shared ReadOnly DgNameHasPriorityChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("DgNameHasPriorityChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DataGridWithColStateSaver))
  ''' <summary>
  ''' Handlers added or removed through this event go into WPF's routed event store rather than a
  ''' normal delegate field.
  ''' </summary>
  Public Custom Event DgNameHasPriorityChanged As RoutedEventHandler
    AddHandler(ByVal value As RoutedEventHandler)
      Me.AddHandler(DgNameHasPriorityChangedEvent, value)
    End AddHandler
    RemoveHandler(ByVal value As RoutedEventHandler)
      Me.RemoveHandler(DgNameHasPriorityChangedEvent, value)
    End RemoveHandler
    RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
      Me.RaiseEvent(e)
    End RaiseEvent
  End Event

#End Region

End Class
