' Reads a UTF-8 log file into a list of entries as soon as it is constructed. Each line goes to
' ParseLogLine. A line with a parseable timestamp and a bracketed level starts a new LogEntry. Any
' other line is appended to the entry being built, so multi-line messages stay together. Entries
' are numbered from 1 in file order.
Imports System.IO
Imports System.Text

Public Class LogFileReader

    Public Sub New(logFilePath As String)
        If String.IsNullOrWhiteSpace(logFilePath) Then Throw New ArgumentNullException(NameOf(logFilePath))
        If Not File.Exists(logFilePath) Then Throw New FileNotFoundException($"Log Datei {logFilePath} konnte nicht gefunden werden.", logFilePath)

        _LogFilePath = logFilePath

        Me.ReadLog()
    End Sub
    Private _LogFilePath As String
    Public ReadOnly Property LogFilePath As String
        Get
            Return Me._LogFilePath
        End Get
    End Property

    Private _LogEntries As New List(Of ILogEntry)
    Public ReadOnly Property LogEntries As List(Of ILogEntry)
        Get
            Return Me._LogEntries
        End Get
    End Property

    Private Sub ReadLog()
        Dim line As String
        Using reader As New StreamReader(Me.LogFilePath, Encoding.UTF8)
            Dim currLogEntry As LogEntry = Nothing
            Dim nummer As Integer
            While Not reader.EndOfStream
                line = reader.ReadLine
                ' The entry is added to the list when its first line is parsed, and continuation
                ' lines still reach it because the list holds that same object.
                If Me.ParseLogLine(line, currLogEntry) Then
                    nummer += 1
                    currLogEntry.SetNumber(nummer)
                    Me.LogEntries.Add(currLogEntry)
                End If
            End While
        End Using
    End Sub

    Protected Overridable Function ParseLogLine(line As String, ByRef logEntry As LogEntry) As Boolean

        If String.IsNullOrWhiteSpace(line) Then Return False

        Dim dtTimestamp As DateTime
        Dim logLevel As LogLevel
        Dim logText As String

        dtTimestamp = DateTime.MinValue
        logLevel = Nothing
        ' This assumes the fixed prefix layout: the first 23 characters hold the timestamp, and
        ' the level sits in the first pair of square brackets.
        If line.Length >= 23 Then
            DateTime.TryParse(line.Substring(0, 23), dtTimestamp)
        End If

        If line.Length >= 33 Then
            Dim pos1 As Integer = line.IndexOf("[") + 1
            Dim pos2 As Integer = line.IndexOf("]")
            If pos1 > 0 AndAlso pos2 > pos1 Then
                [Enum].TryParse(Of LogLevel)(line.Substring(pos1, pos2 - pos1), logLevel)
            End If
        End If

        If line.Length >= LogEntry.PreTextLength Then
            logText = line.Substring(LogEntry.PreTextLength)
        Else
            logText = line
        End If

        ' Comparing with Nothing tests the level against the enum's zero value, so a level whose
        ' underlying value is 0 counts as missing and its line becomes a continuation.
        If dtTimestamp <> DateTime.MinValue AndAlso logLevel <> Nothing Then

            logEntry = New LogEntry(dtTimestamp, logLevel, logText)

            Return True
        Else
            If logEntry IsNot Nothing Then
                If logEntry.Text.Length > 0 Then logEntry.AddText(vbNewLine)
                logEntry.AddText(logText)
            End If

            Return False
        End If

    End Function


End Class
