Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls

Public Module LogDisplayHelper

    ''' <summary>
    ''' This serializes the existence check and directory creation when several threads ask for the
    ''' same folder.
    ''' </summary>
    Private ReadOnly internalSyncObject As New Object

    ''' <summary>
    ''' Liefert das Commen App Data Verzeichnis des Unternehmens[Company]. Kann setzt sich zusammen unter WindoesXP: %Documents and Settings%\All Users\Application Daten, unter Windows7: C:\ProgramData.
    ''' </summary>
    Public Function GetCommonAppDataPath() As String
        ' The result is the special folder plus company and product subfolders, which are created
        ' if missing.
        Return GetSpecialFolderPath(Environment.SpecialFolder.CommonApplicationData, GetType(LogDisplayHelper))
    End Function
    ''' <summary>
    ''' Liefert das Local App Data Verzeichnis des Unternehmens[Company]. Kann setzt sich zusammen unter WindoesXP: %Documents and Settings%\%Username%\Lokale Einstellungen\Application Daten, unter Windows7: C:\Benutzer\%Username%\AppData\Local.
    ''' </summary>
    Public Function GetLocalAppDataPath() As String
        Return GetSpecialFolderPath(Environment.SpecialFolder.LocalApplicationData, GetType(LogDisplayHelper))
    End Function

    ''' <summary>
    ''' Liefert das Roaming App Data Verzeichnis des Unternehmens[Company]. Kann setzt sich zusammen unter WindoesXP: %Documents and Settings%\%Username%\Anwendungsdaten, unter Windows7: C:\Benutzer\%Username%\AppData\Roaming.
    ''' </summary>
    Public Function GetRoamingAppDataPath() As String
        Return GetSpecialFolderPath(Environment.SpecialFolder.ApplicationData, GetType(LogDisplayHelper))
    End Function

    ''' <summary>
    ''' Liefert das Temp Verzeichnis des Users. Kann setzt sich zusammen unter WindoesXP: %Documents and Settings%\%Username%\Lokale Einstellungen\Temp, unter Windows7: C:\Benutzer\%Username%\AppData\Local\Temp.
    ''' </summary>
    Public Function GetUserTempPath() As String
        ' This is the only getter that adds no company or product folder and creates nothing.
        Return IO.Path.GetTempPath()
    End Function

    Private Function GetSpecialFolderPath(ByVal folder As System.Environment.SpecialFolder, ByVal fallbackType As Type) As String
        ' DoNotVerify returns the path even if the folder does not exist yet. The creation below
        ' handles that.
        Dim specFolder As String = Environment.GetFolderPath(folder, Environment.SpecialFolderOption.DoNotVerify)

        Dim company As String = GetAssemblyAttribute(Of AssemblyCompanyAttribute)(Function(a) a.[Company], fallbackType)
        Dim product As String = GetAssemblyAttribute(Of AssemblyProductAttribute)(Function(a) a.[Product], fallbackType)

        ' A missing or blank attribute falls back to fixed names, so the path always has both
        ' levels.
        If String.IsNullOrWhiteSpace(company) Then
            company = "UnknownCompany"
        End If
        If String.IsNullOrWhiteSpace(product) Then
            product = "UnknownProduct"
        End If

        ' This builds one character class of all invalid file name characters. For example,
        ' company "A/B: X" becomes folder "AB X".
        Dim rgx As New Regex(String.Format("[{0}]", Regex.Escape(New String(IO.Path.GetInvalidFileNameChars()))), RegexOptions.Compiled)
        company = rgx.Replace(company, "").Trim()
        product = rgx.Replace(product, "").Trim()

        ' Trimming runs after the removal, so a name left empty or blank just drops that folder
        ' level from the combined path.
        Dim appPath As String = Path.Combine(specFolder, company, product)

        SyncLock internalSyncObject
            If Not System.IO.Directory.Exists(appPath) Then
                System.IO.Directory.CreateDirectory(appPath)
            End If
        End SyncLock

        Return appPath
    End Function

    Private Function GetAssemblyAttribute(Of T As [Attribute])(ByVal getter As Func(Of T, String), ByVal fallbackType As Type) As String
        ' GetEntryAssembly returns Nothing when there is no managed entry point, for example under
        ' some hosts. The fallback then uses this library's own attributes.
        Dim ass = System.Reflection.Assembly.GetEntryAssembly()

        If ass Is Nothing Then
            ass = fallbackType.Assembly
        End If

        ' Only the first attribute of type T counts, and inherited ones are ignored.
        Dim attribute As T = CType(ass.GetCustomAttributes(GetType(T), False).FirstOrDefault(), T)
        If attribute IsNot Nothing Then
            Return getter(attribute)
        Else
            Return ""
        End If

    End Function


#Region "Vorgriefertige Ausgaben mit der LogWindow"


    ''' <summary>
    ''' Darstellung der Logezeilen aus der Summary Datei oder aus dem Hauptprogramm.
    ''' </summary>
    ''' <param name="log">Die Log Bibl die das Formal gesetzt hat.</param>
    ''' <param name="logDescription">Naturlich begründung warum das Protokoll angezeigt werden soll.</param>
    ''' <param name="showSummary">Wenn true dann wird das LogSummary angezeigt, wenn false dann wird das komplette Hauptprogramm angezeigt.</param>
    ''' <param name="ownerWin">das Window als Besitzer</param>
    Public Sub DisplayProtocol(ByVal log As SimpleLoggerBase,
                               Optional ByVal logDescription As String = Nothing,
                               Optional ByVal showSummary As Boolean = True,
                               Optional ByVal ownerWin As Window = Nothing,
                               Optional ByVal asDialog As Boolean = False)

        ' A null log is rejected before either cache is read.
        If log Is Nothing Then
            Throw New NullReferenceException("log")
        End If

        If showSummary Then
            ' For an empty cache, a notice is put before the caller's description, with a blank
            ' line between them.
            If log.LogSummaryEntriesCache.Count = 0 Then
                Dim msg As String = LoggerStrings.MsgTxtNoSummary
                If String.IsNullOrWhiteSpace(logDescription) Then
                    logDescription = msg
                Else
                    logDescription = msg & vbCrLf & vbCrLf & logDescription
                End If
            End If
        Else
            If log.LogEntriesCache.Count = 0 Then
                Dim msg As String = LoggerStrings.MsgTxtNoEntriesInCache
                If String.IsNullOrWhiteSpace(logDescription) Then
                    logDescription = msg
                Else
                    logDescription = msg & vbCrLf & vbCrLf & logDescription
                End If
            End If
        End If

        Dim lw As New LogWindow With {.Owner = ownerWin, .InfoText = logDescription}
        ' The same flag picks both the file and the cache, so the path and the entries always come
        ' from the same log.
        If showSummary Then
            lw.LogFilePath = log.FullPathSummary
            lw.DataContext = log.LogSummaryEntriesCache
        Else
            lw.LogFilePath = log.FullPath
            lw.DataContext = log.LogEntriesCache
        End If
        ' ShowDialog blocks until the window closes, while Show returns immediately.
        If asDialog Then
            lw.ShowDialog()
        Else
            lw.Show()
        End If

    End Sub

#End Region

End Module
