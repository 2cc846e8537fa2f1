' Provides abstract bases for background jobs that publish progress through an IProgress, with
' generic variants for custom progress-info types and for tasks bound to a logger. Derived classes
' drive progress by setting CurrentCount and MaxCount or by calling Report, SetNextProgress and
' SetProgress. Each of these paths ends in one progress-info object being built and handed to the
' IProgress. The cancel-button flag is forced on when no cancellation token was supplied or
' cancellation is already requested. The logging variants forward each TextWrited event of the
' logger as a progress message and detach that handler on Dispose.
Imports System.ComponentModel
Imports System.Text
Imports Ixtelix.Core.Logging

Public MustInherit Class LongRunningTask
    Inherits LongRunningTask(Of ProgressInfo)

    Protected Sub New(ByVal progress As IProgress(Of ProgressInfo),
                      Optional ct As Threading.CancellationToken = Nothing)

        MyBase.New(progress, ct)

    End Sub

End Class

Public MustInherit Class LongRunningTaskWithLog
    Inherits LongRunningTaskWithLog(Of SimpleLogger)

    Protected Sub New(ByVal progress As IProgress(Of ProgressInfo),
                      ByVal log As SimpleLogger,
                      Optional ct As Threading.CancellationToken = Nothing)

        MyBase.New(progress, log, ct)

    End Sub

End Class

Public MustInherit Class LongRunningTaskWithLog(Of TLog As SimpleLoggerBase)
    Inherits LongRunningTask(Of ProgressInfo, TLog)

    Protected Sub New(ByVal progress As IProgress(Of ProgressInfo), ByVal log As TLog,
                      Optional ct As Threading.CancellationToken = Nothing)

        MyBase.New(progress, log, ct)

    End Sub

End Class

Public MustInherit Class LongRunningTask(Of TProgInfo As {New, ProgressInfo})
    Implements IDisposable

    Private disposedValue As Boolean

#Region " FIELDS "

    ''' <summary>
    ''' -1 marks the count as unknown; Report only builds progress text once both count and maximum
    ''' are above -1.
    ''' </summary>
    Private _CurrentCount As Integer = -1

    Private _CancelBtnIsDisabled As Boolean

    Private _Progress As IProgress(Of TProgInfo)
    Private _Ct As Threading.CancellationToken

    Private _IsIndeterminate As Boolean

#End Region


#Region " PROPERTY "

    Protected ReadOnly Property Progress As IProgress(Of TProgInfo)
        Get
            Return Me._Progress
        End Get
    End Property


    Private _ProgressTextFormat As String
    ''' <summary>
    ''' Falls back to GlobalStrings.RecordXofYprocessed when unset or blank; the format receives the
    ''' count as argument 0 and the maximum as argument 1.
    ''' </summary>
    Protected Property ProgressTextFormat As String
        Get
            If String.IsNullOrWhiteSpace(Me._ProgressTextFormat) Then
                Return GlobalStrings.RecordXofYprocessed
            End If
            Return Me._ProgressTextFormat
        End Get
        Set(value As String)
            Me._ProgressTextFormat = value
        End Set
    End Property

    Protected ReadOnly Property Ct As Threading.CancellationToken
        Get
            Return Me._Ct
        End Get
    End Property

    Protected Property IsIndeterminate As Boolean
        Get
            Return Me._IsIndeterminate
        End Get
        Set(value As Boolean)
            Me._IsIndeterminate = value
        End Set
    End Property

    Protected Property CancelBtnIsDisabled As Boolean
        Get
            ' Latches: once the getter finds the token empty or cancelled, the flag stays True,
            ' and the setter cannot clear it afterwards either.
            If Me._CancelBtnIsDisabled Then Return Me._CancelBtnIsDisabled
            If Me.Ct = Threading.CancellationToken.None OrElse Me.Ct.IsCancellationRequested Then
                Me._CancelBtnIsDisabled = True
            End If
            Return Me._CancelBtnIsDisabled
        End Get
        Set(value As Boolean)
            ' With a live, uncancelled token the flag can be switched freely; otherwise any
            ' assignment ends up True.
            If Equals(Me._CancelBtnIsDisabled, value) Then Exit Property
            If Me.Ct = Threading.CancellationToken.None OrElse Me.Ct.IsCancellationRequested Then
                Me._CancelBtnIsDisabled = True
                Exit Property
            End If
            Me._CancelBtnIsDisabled = value
        End Set
    End Property

    Protected Property CurrentCount As Integer
        Get
            Return Me._CurrentCount
        End Get
        Set(value As Integer)
            ' A changed count publishes a bare snapshot at once. A Report call that changes the
            ' count therefore publishes twice: first the setter's update without a message, then
            ' the call's own.
            If Me._CurrentCount = value Then Exit Property
            Me._CurrentCount = value
            Me.Report()
        End Set
    End Property

    Protected Property MaxCount As Integer = -1

#End Region


    Protected Sub New(ByVal progress As IProgress(Of TProgInfo),
                      Optional ct As Threading.CancellationToken = Nothing)

        If progress Is Nothing Then Throw New ArgumentNullException("progress")
        Me._Progress = progress
        Me._Ct = ct
        ' A default token equals CancellationToken.None, so tasks created without a token start
        ' with the cancel button disabled.
        Me.CancelBtnIsDisabled = Me.Ct = Threading.CancellationToken.None

    End Sub


#Region " METHODS "

    Protected Sub Report(Optional ByVal message As String = Nothing,
                         Optional ByVal value As Double = -1.0,
                         Optional ByVal progressText As String = Nothing,
                         Optional ByVal maximum As Double = -1.0,
                         Optional ByVal minimum As Double = -1.0,
                         Optional ByVal additionalProgressText As String = Nothing)

        If Me.Progress Is Nothing Then Exit Sub

        ' Arguments of -1 or lower leave the stored values alone; CInt rounds to even, e.g. 2.5
        ' becomes 2.
        If value > -1.0 Then Me.CurrentCount = CInt(value)
        If maximum > -1.0 Then Me.MaxCount = CInt(maximum)
        ' Keeps the maximum from falling below the count, e.g. count 12 with maximum 10 raises the
        ' maximum to 12.
        If Me.CurrentCount > Me.MaxCount Then Me.MaxCount = Me.CurrentCount

        Dim progTxt As String = progressText
        ' An explicit progressText always wins; otherwise, with count 3 and maximum 10, the text
        ' is the format filled with 3 and 10, plus any additional line.
        If progTxt Is Nothing AndAlso Me.CurrentCount > -1 AndAlso Me.MaxCount > -1 Then
            progTxt = CreateProgressText(Me.CurrentCount, Me.MaxCount, additionalProgressText)
        End If

        ' Minimum is passed through unchanged, so it stays -1 unless the caller supplies it.
        Me.Report(New TProgInfo With {.Message = message,
              .Value = Me.CurrentCount,
              .ProgressText = progTxt,
              .Maximum = Me.MaxCount,
              .Minimum = minimum,
              .IsIndeterminate = Me.IsIndeterminate,
              .CancelBtnIsDisabled = Me.CancelBtnIsDisabled})

    End Sub


    ''' <summary>
    ''' Sends the object as given without touching CurrentCount or MaxCount, so later reports do not
    ''' reflect its values.
    ''' </summary>
    Protected Sub Report(ByVal progInfo As TProgInfo)

        If Me.Progress Is Nothing Then Exit Sub
        Me.Progress.Report(progInfo)

    End Sub


    Protected Sub SetNextProgress(Optional additionalProgressText As String = Nothing,
                                  Optional ByVal [step] As Integer = 1)
        ' Adds the step to the current count; from the initial -1, a first step of 1 yields 0.
        Me.Report(, Me.CurrentCount + [step],, ,, additionalProgressText)
    End Sub


    Protected Overridable Sub SetProgress(ByVal progressTask As ProgressTask,
                                          ByVal value As Integer,
                                          ByVal additionalProgressText As String)

        ' MaxCount is set before CurrentCount so the report raised by the count setter already
        ' carries the new maximum. If the count was already 0, no report is sent.
        If progressTask = ProgressTask.StartNewProgress Then
            Me.MaxCount = If(value < 1, 1, value)
            Me.CurrentCount = 0
        Else
            ' The value acts as the step and is clamped to at least 1; VB treats Nothing as equal
            ' to "", so both become Nothing.
            Me.SetNextProgress(If(additionalProgressText = "", Nothing, additionalProgressText), If(value < 1, 1, value))
        End If

    End Sub


    Protected Function CreateProgressText(ByVal count As Integer,
                                          ByVal maximum As Integer,
                                          Optional additionalLine As String = Nothing) As String

        Dim txt As New StringBuilder
        txt.AppendFormat(Me.ProgressTextFormat, count, maximum)
        ' Blank extra text is dropped; otherwise it goes on a new line below the formatted count.
        If Not String.IsNullOrWhiteSpace(additionalLine) Then
            txt.AppendLine()
            txt.Append(additionalLine)
        End If

        Return txt.ToString

    End Function

#End Region

    ''' <summary>
    ''' Only sets the flag; derived classes override this to release their own resources and must
    ''' call the base.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

Public MustInherit Class LongRunningTask(Of TProgInfo As {New, ProgressInfo}, TLog As SimpleLoggerBase)
    Inherits LongRunningTask(Of TProgInfo)

#Region " FIELDS "

#End Region


#Region " PROPERTY "

    Private _Log As TLog
    Protected ReadOnly Property Log As TLog
        Get
            Return Me._Log
        End Get
    End Property

#End Region


    Protected Sub New(ByVal progress As IProgress(Of TProgInfo),
                      ByVal log As TLog,
                      Optional ct As Threading.CancellationToken = Nothing)

        MyBase.New(progress, ct)

        If log Is Nothing Then Throw New ArgumentNullException(NameOf(log))
        Me._Log = log

        ' From here on, every logged text is republished through Report, which also refreshes the
        ' count-based progress text.
        AddHandler Me.Log.TextWrited, AddressOf Me.Log_TextWrited

    End Sub


#Region " METHODS "

    Private Sub Log_TextWrited(ByVal sender As Object, ByVal e As TextWritedEventArgs)

        Me.Report(e.Text)

    End Sub

#End Region

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The handler is removed only on an explicit Dispose, not on the finalizer path.
        If disposing Then
            If Me.Log IsNot Nothing Then
                RemoveHandler Me.Log.TextWrited, AddressOf Me.Log_TextWrited

            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
