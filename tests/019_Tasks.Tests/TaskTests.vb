Imports System.IO
Imports Ixtelix.Core.Logging
Imports Ixtelix.Tasks
Imports Xunit

Public Class TaskTests

    Private Class Reports
        Implements IProgress(Of ProgressInfo)
        ''' <summary>
        ''' Every report is kept in the order it arrived, so the test can pick reports by position.
        ''' </summary>
        Public ReadOnly Items As New List(Of ProgressInfo)
        Public Sub Report(value As ProgressInfo) Implements IProgress(Of ProgressInfo).Report
            Items.Add(value)
        End Sub
    End Class

    Private Class CountingTask
        Inherits LongRunningTaskWithLog
        Public Sub New(progress As IProgress(Of ProgressInfo), log As SimpleLogger,
                       Optional ct As Threading.CancellationToken = Nothing)
            MyBase.New(progress, log, ct)
        End Sub
        Public Sub Run()
            ' Starting a new progress with 4 reports value 0 and maximum 4, which produces "Record
            ' 0 of 4 processed".
            SetProgress(ProgressTask.StartNewProgress, 4, Nothing)
            SetProgress(ProgressTask.Progress, 1, "tblA")
            ' A line written to the task's log also reaches the progress receiver as the Message
            ' of the last report.
            Log.Info("Tabelle tblA exportiert")
        End Sub
    End Class

    <Fact>
    Public Sub TaskReportsCountTextAndLogMessages()
        Dim log = SimpleLogger.Log
        log.Path = Path.GetTempPath()
        log.FileName = SimpleLoggerBase.CreateFileName("TasksTest", False, False)
        Dim reports As New Reports()
        ' The task is disposed before the shared logger is destroyed.
        Using task As New CountingTask(reports, log)
            task.Run()
        End Using
        SimpleLogger.DestroyInstance()

        Dim first = reports.Items.First()
        Assert.Equal(0, first.Value)
        Assert.Equal(4, first.Maximum)
        Assert.Equal("Record 0 of 4 processed", first.ProgressText)
        ' The step reports once from the count change, then again with the extra line.
        Assert.Equal("Record 1 of 4 processed" & Environment.NewLine & "tblA", reports.Items(2).ProgressText)
        ' Without a cancellation token the cancel button stays disabled.
        Assert.True(reports.Items(2).CancelBtnIsDisabled)
        Assert.Equal("Tabelle tblA exportiert", reports.Items.Last().Message)
    End Sub
    <Fact>
    Public Sub CancellingDisablesTheCancelButton()
        Dim reports As New Reports()
        ' With a token present the cancel button stays enabled. After Cancel, a further run
        ' reports the button as disabled.
        Using cts As New Threading.CancellationTokenSource(), task As New CountingTask(reports, SimpleLogger.Log, cts.Token)
            task.Run()
            Assert.False(reports.Items.Last().CancelBtnIsDisabled)
            cts.Cancel()
            task.Run()
            Assert.True(reports.Items.Last().CancelBtnIsDisabled)
        End Using
        ' The shared logger is reset so later tests start clean.
        SimpleLogger.DestroyInstance()
    End Sub
End Class
