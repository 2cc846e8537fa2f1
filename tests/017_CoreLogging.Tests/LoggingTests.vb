Imports System.IO
Imports Ixtelix.Core.Logging
Imports Xunit

Public Class LoggingTests
    <Fact>
    Public Sub LoggerWritesEntriesThatReaderReadsBackWithLevels()
        ' SimpleLogger.Log is one shared instance, so the path and file name are set before
        ' writing. DeleteLog clears any file left from an earlier run.
        Dim log = SimpleLogger.Log
        log.Path = Path.GetTempPath()
        log.FileName = SimpleLoggerBase.CreateFileName("CoreLoggingTest", False, False)
        log.DeleteLog()
        log.Info("Start")
        log.Debug("not written with the default levels")
        log.WarningFormat("Tabelle {0} fehlt", "tblA")
        log.Error("Fehler", New InvalidOperationException("kaputt"))
        ' The file is read only after the logger reports that it has finished writing.
        log.WaitUntilFileIsWritten()

        Dim entries = New LogFileReader(log.FullPath).LogEntries
        Assert.Equal({LogLevel.INFO, LogLevel.WARNING, LogLevel.ERROR}, entries.Select(Function(e) e.LogLevel).ToArray())
        ' The Debug line is not written, so the entry numbers count only written entries, 1 to 3.
        Assert.Equal({1, 2, 3}, entries.Select(Function(e) e.Number).ToArray())
        Assert.Equal("Tabelle tblA fehlt", entries(1).Text)
        ' The exception lines are continuation lines of the error entry.
        Assert.StartsWith("Fehler" & vbNewLine & "Message: kaputt", entries(2).Text)
        ' Destroying the shared logger lets the next test start with a fresh one.
        SimpleLogger.DestroyInstance()
    End Sub
End Class
