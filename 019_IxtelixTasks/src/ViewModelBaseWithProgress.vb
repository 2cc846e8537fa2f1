' Supplies abstract view-model bases that expose progress state to a bound view and raise
' PropertyChanging and PropertyChanged around each property write. Reports sent through the
' protected Progress object reach ProgressChanged, which replaces the whole ProgressInfo instance
' between the two events. The generic variants further down fix the progress type to ProgressInfo
' and add a logger. InitLog must supply that logger before Log is read, and DisplayProtocol does
' nothing when no logger was set. Dispose detaches the report handler and then calls OnDispose.
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports Ixtelix.Core.Logging

''' <summary>
''' TProgInfo needs New so that InitProgressInfo can create a default instance when none exists.
''' </summary>
Public MustInherit Class ViewModelBaseWithProgress(Of TProgInfo As {ProgressInfo, New})
  Implements INotifyPropertyChanging, INotifyPropertyChanged, IDisposable

#Region "Fields"

  Private _DisplayName As String

  Private ReadOnly _Progress As Progress(Of TProgInfo)

  Private _ProgressInfo As TProgInfo
  Private _IsInProgress As Boolean
  Private _IsCanceling As Boolean
  Private _IsFinished As Boolean

#End Region ' Fields


#Region "Constructors"

  Protected Sub New()
    ' Progress(Of T) captures the current SynchronizationContext when it is created and posts
    ' ProgressChanged to it, so creating the view model on the UI thread delivers reports there.
    _Progress = New Progress(Of TProgInfo)
    AddHandler _Progress.ProgressChanged, AddressOf ProgressChanged
    ' Runs after the handler is attached, so ProgressInfo is already non-Nothing when the
    ' constructor returns.
    InitProgressInfo()
  End Sub

#End Region ' Constructors


#Region "Properties"

  Public Overridable Property DisplayName As String
    Get
      Return _DisplayName
    End Get
    Protected Set
      ' The equality check keeps a repeated assignment of the same text from raising either event.
      If String.Equals(_DisplayName, Value) Then Exit Property
      OnPropertyChanging()
      _DisplayName = Value
      OnPropertyChanged()
    End Set
  End Property

  Public Property ProgressInfo As TProgInfo
    Get
      Return _ProgressInfo
    End Get
    Protected Set
      ' Unlike the other setters, this raises no notifications, so a bound view will not see a
      ' value replaced here.
      _ProgressInfo = Value
    End Set
  End Property

  Public Property IsInProgress As Boolean
    Get
      Return _IsInProgress
    End Get
    Set
      If _IsInProgress = Value Then Exit Property
      OnPropertyChanging()
      _IsInProgress = Value
      OnPropertyChanged()
    End Set
  End Property

  Public Property IsCanceling As Boolean
    Get
      Return _IsCanceling
    End Get
    Set
      If _IsCanceling = Value Then Exit Property
      OnPropertyChanging()
      _IsCanceling = Value
      OnPropertyChanged()
    End Set
  End Property

  Public Property IsFinished As Boolean
    Get
      Return _IsFinished
    End Get
    Set
      If _IsFinished = Value Then Exit Property
      OnPropertyChanging()
      _IsFinished = Value
      OnPropertyChanged()
    End Set
  End Property

#End Region ' Properties

#Region "Progress"

  Protected ReadOnly Property Progress As IProgress(Of TProgInfo)
    Get
      Return _Progress
    End Get
  End Property

  Protected Overridable Sub InitProgressInfo()
    If _ProgressInfo Is Nothing Then
      ' The default is a range of 0 to 1 at value 0, determinate, with the cancel button disabled.
      _ProgressInfo = New TProgInfo() With {
                                          .Minimum = 0,
                                          .Maximum = 1,
                                          .Value = 0,
                                          .IsIndeterminate = False,
                                          .CancelBtnIsDisabled = True
                                          }
    End If
  End Sub

  Protected Overridable Sub ResetProgressInfo()
    OnPropertyChanging(NameOf(ProgressInfo))
    ' Clearing the field first makes InitProgressInfo build a fresh default instead of keeping the
    ' current instance.
    _ProgressInfo = Nothing
    InitProgressInfo()
    OnPropertyChanged(NameOf(ProgressInfo))

    ' Runs after the ProgressInfo events, so observers see the reset values before IsInProgress
    ' turns False.
    IsInProgress = False
  End Sub

  Private Sub ProgressChanged(sender As Object, e As TProgInfo)
    OnPropertyChanging(NameOf(ProgressInfo))
    ' Stores the reported instance itself rather than copying its values into the existing one.
    _ProgressInfo = e
    OnPropertyChanged(NameOf(ProgressInfo))
  End Sub

#End Region ' Progress

#Region "INotifiy..."

  Public Event PropertyChanged As PropertyChangedEventHandler _
    Implements INotifyPropertyChanged.PropertyChanged
  Public Event PropertyChanging As PropertyChangingEventHandler _
    Implements INotifyPropertyChanging.PropertyChanging

  Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
    ' CallerMemberName fills in the calling property's name; a blank or whitespace name raises no
    ' event.
    If Not String.IsNullOrWhiteSpace(propertyName) Then _
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub

  Protected Overridable Sub OnPropertyChanging(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
    If Not String.IsNullOrWhiteSpace(propertyName) Then _
      RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(propertyName))
  End Sub

#End Region ' INotifiy...

#Region "IDisposable"

  Public Sub Dispose() Implements IDisposable.Dispose
    If _Progress IsNot Nothing Then
      ' A new AddressOf for the same method on the same instance matches the delegate added in the
      ' constructor, so the handler is removed.
      RemoveHandler _Progress.ProgressChanged, AddressOf ProgressChanged
    End If
    OnDispose()
  End Sub

  Protected Overridable Sub OnDispose()
    ' Leer lassen oder von abgeleiteter Klasse ersetzen.
  End Sub

#End Region ' IDisposable

End Class

Public MustInherit Class ViewModelBaseWithProgress
  Inherits ViewModelBaseWithProgress(Of ProgressInfo)

#Region "Constructors"

  Protected Sub New()
    MyBase.New()
  End Sub

#End Region ' Constructors


End Class


''' <summary>
''' Non-generic shortcut that fixes the logger type to SimpleLogger.
''' </summary>
Public MustInherit Class ViewModelBaseWithProgressAndLog
  Inherits ViewModelBaseWithProgressAndLog(Of SimpleLogger)

#Region "Constructors"

  Protected Sub New()
    MyBase.New()
  End Sub

#End Region ' Constructors

End Class


Public MustInherit Class ViewModelBaseWithProgressAndLog(Of TLog As SimpleLoggerBase)
  Inherits ViewModelBaseWithProgress(Of ProgressInfo, TLog)

#Region "Constructors"

  Protected Sub New()
    MyBase.New()
  End Sub

#End Region ' Constructors

End Class


Public MustInherit Class ViewModelBaseWithProgress(Of TProgInfo As {ProgressInfo, New}, TLog As SimpleLoggerBase)
  Inherits ViewModelBaseWithProgress(Of TProgInfo)

#Region "Fields"

  Private _Log As TLog

#End Region ' Fields

#Region "Constructors"

  Protected Sub New()
    MyBase.New()
  End Sub

#End Region ' Constructors

#Region "Properties / Log"

  Protected ReadOnly Property Log As TLog
    Get
      ' Reading Log before InitLog has stored an instance throws instead of returning Nothing.
      If _Log Is Nothing Then Throw New InvalidOperationException(GlobalStrings.ExErrMsgNoLoggerInstance)
      Return _Log
    End Get
  End Property

  Protected Overridable Sub InitLog(logInstance As TLog)
    If logInstance Is Nothing Then Throw New ArgumentNullException(NameOf(logInstance))
    ' Only the first instance is kept; a later call leaves the earlier logger in place but still
    ' turns on summary caching for it.
    If _Log Is Nothing Then _Log = logInstance
    Log.CachingLogEntriesForSummary = True
  End Sub

#End Region ' Properties / Log

#Region "DisplayProtocol"

  Protected Sub DisplayProtocol(Optional logDescription As String = Nothing, Optional showSummary As Boolean = True,
                                Optional ownerWin As System.Windows.Window = Nothing, Optional asDialog As Boolean = False)
    If _Log IsNot Nothing Then
      ' Waits until the log file is written before handing the logger to the display helper.
      _Log.WaitUntilFileIsWritten()
      LogDisplayHelper.DisplayProtocol(_Log, logDescription, showSummary, ownerWin, asDialog)
    End If
  End Sub

#End Region ' DisplayProtocol

End Class
