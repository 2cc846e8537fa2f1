' Adds a second, nested progress level (the "sub" values) beside the main one and turns both into
' ExpImpProgressInfo snapshots passed to the base Report. Report takes optional overrides in which
' -1 or Nothing means "keep what is stored", raises each maximum when its count has passed it, and
' builds progress text when none is given. Giving SubCurrentCount a new value reports at once, and
' SetNextSubProgress moves it forward by a step. The sub text format falls back to the main format
' while it is blank.
Imports System.Text
Imports System.Threading
Imports Ixtelix.Core.Logging
Imports Ixtelix.Tasks

Public MustInherit Class BaseTask
    Inherits LongRunningTask(Of ExpImpProgressInfo, SimpleLogger)

    ''' <summary>
    ''' -1 means no sub count yet, and Report builds no sub progress text until both this and
    ''' SubMaxCount are above -1.
    ''' </summary>
    Private _SubCurrentCount As Integer = -1
    Private _SubProgressTextFormat As String
    Private _SubIsIndeterminate As Boolean
    Private _SubMaxCount As Integer

    Protected Sub New(progress As IProgress(Of ExpImpProgressInfo), log As SimpleLogger, Optional ct As CancellationToken = Nothing)
        MyBase.New(progress, log, ct)
        ' Starts at -1 for the same reason as the sub count: no sub text is formatted until a
        ' maximum or a count arrives.
        SubMaxCount = -1
    End Sub
    Protected Property SubProgressTextFormat As String
        Get
            ' A blank sub format (Nothing, empty or spaces) uses the main format, so both levels
            ' share one text pattern unless one is set.
            If String.IsNullOrWhiteSpace(_SubProgressTextFormat) Then
                Return MyBase.ProgressTextFormat
            Else
                Return _SubProgressTextFormat
            End If
        End Get
        Set
            _SubProgressTextFormat = Value
        End Set
    End Property
    Protected Property SubIsIndeterminate As Boolean
        Get
            Return _SubIsIndeterminate
        End Get
        Set
            _SubIsIndeterminate = Value
        End Set
    End Property

    Protected Property SubCurrentCount As Integer
        Get
            Return _SubCurrentCount
        End Get
        Set
            ' Only a change reports, and it reports at once. Report itself stores the value
            ' without this setter.
            If Not _SubCurrentCount = Value Then
                _SubCurrentCount = Value
                Report()
            End If
        End Set
    End Property

    Protected Property SubMaxCount As Integer
        Get
            Return _SubMaxCount
        End Get
        Set
            _SubMaxCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Every numeric parameter uses -1 as "not given". minimum and subMinimum are passed on as they
    ''' are, so an omitted one is sent as -1.
    ''' </summary>
    Protected Overloads Sub Report(Optional message As String = Nothing,
                                   Optional value As Double = -1,
                                   Optional progressText As String = Nothing,
                                   Optional maximum As Double = -1,
                                   Optional minimum As Double = -1,
                                   Optional additionalProgressText As String = Nothing,
                                   Optional subMessage As String = Nothing,
                                   Optional subValue As Double = -1,
                                   Optional subProgressText As String = Nothing,
                                   Optional subMaximum As Double = -1,
                                   Optional subMinimum As Double = -1,
                                   Optional subAdditionalProgressText As String = Nothing)

        ' The return comes before any value is stored, so with no progress sink the counts passed
        ' in are dropped, not kept for later.
        If Me.Progress Is Nothing Then Return

        If value > -1 Then CurrentCount = CType(value, Integer)
        If maximum > -1 Then MaxCount = CType(maximum, Integer)
        ' Writing through the SubCurrentCount setter here would call Report again from inside
        ' Report.
        If subValue > -1 Then _SubCurrentCount = CType(subValue, Integer)
        If subMaximum > -1 Then SubMaxCount = CType(subMaximum, Integer)

        ' A count past its maximum raises the maximum: CurrentCount 12 with MaxCount 10 gives
        ' MaxCount 12, so the bar never goes past full.
        If CurrentCount > MaxCount Then MaxCount = CurrentCount
        If SubCurrentCount > SubMaxCount Then SubMaxCount = SubCurrentCount

        Dim actProgressText As String = progressText
        ' Text passed in is used as it is; otherwise text is formatted only when both count and
        ' maximum are known (above -1).
        If actProgressText Is Nothing AndAlso CurrentCount > -1 AndAlso MaxCount > -1 Then actProgressText = CreateProgressText(CurrentCount, MaxCount, additionalProgressText)
        Dim actSubProgressText As String = subProgressText
        If actSubProgressText Is Nothing AndAlso SubCurrentCount > -1 AndAlso SubMaxCount > -1 Then actSubProgressText = CreateSubProgressText(SubCurrentCount, SubMaxCount, subAdditionalProgressText)

        Dim pinfo As New ExpImpProgressInfo() With {.Message = message,
                                                    .Value = CurrentCount,
                                                    .ProgressText = actProgressText,
                                                    .Maximum = MaxCount,
                                                    .Minimum = minimum,
                                                    .IsIndeterminate = IsIndeterminate,
                                                    .SubMessage = subMessage,
                                                    .SubValue = SubCurrentCount,
                                                    .SubProgressText = actSubProgressText,
                                                    .SubMaximum = SubMaxCount,
                                                    .SubMinimum = subMinimum,
                                                    .SubIsIndeterminate = SubIsIndeterminate,
                                                    .CancelBtnIsDisabled = CancelBtnIsDisabled
                                                   }

        MyBase.Report(pinfo)
    End Sub

    Protected Sub SetNextSubProgress(Optional subAdditionalProgressText As String = Nothing, Optional [step] As Integer = 1)
        ' Starting from SubCurrentCount 4 with step 1 gives subValue 5. From the initial -1 the
        ' first call gives 0, which is reported because it is above -1.
        Report(subValue:=SubCurrentCount + [step], subAdditionalProgressText:=subAdditionalProgressText)
    End Sub

    Protected Function CreateSubProgressText(subCount As Integer, subMaximum As Integer, Optional additionalLine As String = Nothing) As String
        Dim progrtextsb As New StringBuilder()
        ' The format gets the count as {0} and the maximum as {1}.
        progrtextsb.AppendFormat(SubProgressTextFormat, subCount, subMaximum)

        ' Extra text goes on its own line below the formatted count.
        If Not String.IsNullOrWhiteSpace(additionalLine) Then
            progrtextsb.AppendLine()
            progrtextsb.Append(additionalLine)
        End If

        Return progrtextsb.ToString
    End Function

End Class
