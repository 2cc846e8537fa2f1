' Appends timestamped lines to one numbered text file per instance, named from the count of files
' already in the log directory.
Imports System.IO
Public Class Logger
    Private logDirectory As String
    Private logname As String
    Private logFileCounter As Integer

    Public Sub New(ByVal directory As String, logname As String)
        Me.logDirectory = directory
        Me.logname = logname
        ' Four existing files give counter 5, so every line of this instance goes to
        ' 005_logname.txt.
        logFileCounter = System.IO.Directory.GetFiles(directory).Length + 1
    End Sub

    Public Sub AppendToLog(ByVal info As String)
        Dim logline As String = String.Format("{0:dd.MM.yy HH:mm:ss}   {1}", Date.Now, info) & vbNewLine
        Dim logfile As String = String.Format("{0:000}_{1}.txt", logFileCounter, logname)

        File.AppendAllText(Path.Combine(logDirectory, logfile), logline)
    End Sub

End Class
