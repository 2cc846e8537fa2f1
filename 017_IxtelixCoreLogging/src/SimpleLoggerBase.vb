Imports System.IO
Imports System.Text

''' <summary>
''' Schreibt Log-Einträge (Format von <see cref="LogEntry"/>) in die Datei <see cref="FullPath"/>.
''' Mit <see cref="CachingLogEntriesForSummary"/> werden die Einträge zusätzlich im Speicher
''' gehalten und die Summary-Einträge (INFO, WARNING, ERROR, FATAL) in <see cref="FullPathSummary"/>
''' geschrieben.
''' </summary>
Public MustInherit Class SimpleLoggerBase
    Implements ISimpleLogger

    ''' <summary>
    ''' Guards the singleton creation in derived classes and every write to the files.
    ''' </summary>
    Protected Shared ReadOnly syncObject As New Object

    ''' <summary>
    ''' Every public level method hands its fixed level to Write. Write drops levels that are not
    ''' set in WriteLogLevel, builds a LogEntry and appends it to FullPath under the shared lock.
    ''' When caching is on, Write also keeps the entry in memory and copies summary-level entries to
    ''' a sibling summary file. It raises TextWrited after the lock is released. The lock is Shared,
    ''' so all instances of all derived classes serialise their file writes, DeleteLog and cache
    ''' snapshots on one object. WaitUntilFileIsWritten and Dispose simply wait on that lock.
    ''' </summary>
    Private Const LogExtension As String = ".log"
    ''' <summary>
    ''' Goes between the base name and the extension: FileName "App.log" gives the summary file
    ''' "App_Summary.log" in the same directory.
    ''' </summary>
    Private Const SummarySuffix As String = "_Summary"

    ''' <summary>
    ''' Filled only while CachingLogEntriesForSummary is True and touched only under syncObject;
    ''' DeleteLog is the only code that empties them.
    ''' </summary>
    Private ReadOnly _LogEntriesCache As New List(Of ILogEntry)
    Private ReadOnly _LogSummaryEntriesCache As New List(Of ILogEntry)
    Private _disposed As Boolean

    Protected Sub New()
        ' Defaults that a caller can change before the first write: the user's temp directory and
        ' a file named after the entry assembly.
        Path = IO.Path.GetTempPath()
        ' With no entry assembly the fixed fallback name is used; both flags are False, so for an
        ' entry assembly "App" the result is just "App.log".
        FileName = CreateFileName(If(Reflection.Assembly.GetEntryAssembly()?.GetName().Name, "Ixtelix"), False, False)
        WriteLogLevel = LogLevel.DEFAULT
    End Sub

    ''' <summary>
    ''' Wird nach jedem geschriebenen Eintrag ausgelöst.
    ''' </summary>
    Public Event TextWrited As TextWritedEventHandler

    ''' <summary>
    ''' Verzeichnis der Log-Datei.
    ''' </summary>
    Public Property Path As String

    ''' <summary>
    ''' Name der Log-Datei (ohne Verzeichnis).
    ''' </summary>
    Public Property FileName As String

    ''' <summary>
    ''' Die Level (Flags), die geschrieben werden.
    ''' </summary>
    Public Property WriteLogLevel As LogLevel

    ''' <summary>
    ''' True: Einträge werden im Speicher gehalten und die Summary-Datei geschrieben.
    ''' </summary>
    Public Property CachingLogEntriesForSummary As Boolean

    Public ReadOnly Property FullPath As String
        Get
            Return IO.Path.Combine(Path, FileName)
        End Get
    End Property

    Public ReadOnly Property FullPathSummary As String
        Get
            ' The summary name is derived from FileName on every read, so changing FileName or
            ' Path also moves the summary file: "Logs\App.log" gives "Logs\App_Summary.log".
            Return IO.Path.Combine(Path, IO.Path.GetFileNameWithoutExtension(FileName) & SummarySuffix & IO.Path.GetExtension(FileName))
        End Get
    End Property

    Public ReadOnly Property LogEntriesCache As IList(Of ILogEntry)
        Get
            SyncLock syncObject
                ' Returns a copy made under the lock, so a caller can enumerate it while other
                ' threads keep writing; later entries do not appear in a copy already taken.
                Return _LogEntriesCache.ToList()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property LogSummaryEntriesCache As IList(Of ILogEntry)
        Get
            SyncLock syncObject
                Return _LogSummaryEntriesCache.ToList()
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Bildet einen Dateinamen "[Programm_]name[_Benutzer].log".
    ''' </summary>
    Public Shared Function CreateFileName(ByVal name As String, ByVal withAppName As Boolean, ByVal withUserName As Boolean) As String
        Dim sb As New StringBuilder()
        If withAppName Then
            Dim app = Reflection.Assembly.GetEntryAssembly()
            If app IsNot Nothing Then sb.Append(app.GetName().Name).Append("_")
        End If
        sb.Append(name)
        If withUserName Then sb.Append("_").Append(Environment.UserName)
        sb.Append(LogExtension)
        ' Splitting on the invalid file-name characters and joining with "_" turns each such
        ' character into an underscore, for example name "a:b" gives "a_b.log"; this also covers
        ' the user and assembly names.
        Return String.Join("_", sb.ToString().Split(IO.Path.GetInvalidFileNameChars()))
    End Function

    ''' <summary>
    ''' The level methods differ only in the LogLevel they pass; the Error and Fatal overloads with
    ''' innerEx attach an exception to the entry.
    ''' </summary>
    Public Sub Debug(ByVal message As Object) Implements ISimpleLogger.Debug
        Write(LogLevel.DEBUG, message, Nothing)
    End Sub

    Public Sub Info(ByVal message As Object) Implements ISimpleLogger.Info
        Write(LogLevel.INFO, message, Nothing)
    End Sub

    Public Sub Warning(ByVal message As Object) Implements ISimpleLogger.Warning
        Write(LogLevel.WARNING, message, Nothing)
    End Sub

    Public Sub Trace(ByVal message As Object) Implements ISimpleLogger.Trace
        Write(LogLevel.TRACE, message, Nothing)
    End Sub

    Public Sub [Error](ByVal message As Object) Implements ISimpleLogger.Error
        Write(LogLevel.ERROR, message, Nothing)
    End Sub

    Public Sub [Error](ByVal message As Object, ByVal innerEx As Exception) Implements ISimpleLogger.Error
        Write(LogLevel.ERROR, message, innerEx)
    End Sub

    Public Sub Fatal(ByVal message As Object) Implements ISimpleLogger.Fatal
        Write(LogLevel.FATAL, message, Nothing)
    End Sub

    Public Sub Fatal(ByVal message As Object, ByVal innerEx As Exception) Implements ISimpleLogger.Fatal
        Write(LogLevel.FATAL, message, innerEx)
    End Sub

    Protected Overridable Sub Write(ByVal level As LogLevel, ByVal message As Object, ByVal innerEx As Exception)
        ' Bitwise flag test: an entry is written only if its level's bit is set in WriteLogLevel,
        ' so with WriteLogLevel 0 nothing is logged and no event is raised.
        If (WriteLogLevel And level) = 0 Then Return

        ' An exception passed as the message, with no separate innerEx, is moved to innerEx so it
        ' is kept as an exception; the entry's message text then becomes empty.
        If innerEx Is Nothing AndAlso TypeOf message Is Exception Then
            innerEx = CType(message, Exception)
            message = Nothing
        End If
        ' A message of Nothing gives empty text instead of failing on ToString.
        Dim entry As New LogEntry(level, If(message?.ToString(), ""), innerEx)

        ' Holding the Shared lock across the main and summary appends keeps entries from different
        ' threads or loggers from interleaving within a file.
        SyncLock syncObject
            AppendToFile(FullPath, entry)
            If CachingLogEntriesForSummary Then
                _LogEntriesCache.Add(entry)
                ' Only levels inside the LogLevel.SUMMARY mask go to the summary file, and that
                ' file is written only while caching is on.
                If (LogLevel.SUMMARY And level) <> 0 Then
                    AppendToFile(FullPathSummary, entry)
                    _LogSummaryEntriesCache.Add(entry)
                End If
            End If
        End SyncLock

        ' Raised after the lock is released, so handlers that run for a long time do not block
        ' writers on other threads.
        RaiseEvent TextWrited(Me, New TextWritedEventArgs(entry))
    End Sub

    Private Shared Sub AppendToFile(ByVal filePath As String, ByVal entry As LogEntry)
        ' CreateDirectory creates any missing folders and does nothing when they exist. The file
        ' is opened, appended to in UTF-8 and closed on each call, so no handle stays open between
        ' entries.
        Directory.CreateDirectory(IO.Path.GetDirectoryName(filePath))
        File.AppendAllText(filePath, entry.GetFormattedText() & Environment.NewLine, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Löscht die Log- und die Summary-Datei und leert die Caches.
    ''' </summary>
    Public Sub DeleteLog()
        SyncLock syncObject
            ' File.Delete does not fail when the file does not exist. The lock keeps a concurrent
            ' Write from recreating a file halfway through the deletion.
            File.Delete(FullPath)
            File.Delete(FullPathSummary)
            _LogEntriesCache.Clear()
            _LogSummaryEntriesCache.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Wartet, bis ein laufender Schreibvorgang beendet ist.
    ''' </summary>
    Public Sub WaitUntilFileIsWritten()
        ' The empty block only acquires and releases the lock: it returns once any write or delete
        ' already holding it has finished, and at once when none is running.
        SyncLock syncObject
        End SyncLock
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes repeated Dispose calls do nothing; on disposal the object only waits for
        ' a running write, since there is no file handle to close.
        If Not _disposed Then
            If disposing Then WaitUntilFileIsWritten()
            _disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
