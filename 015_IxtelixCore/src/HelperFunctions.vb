' Gathers shared application helpers: enum descriptions, reflection lookups, per-user data
' folders, debug timing, version text and exception log formatting. The data-folder helpers both
' strip invalid file-name characters from company and product names, build a folder path, and
' create it under the module-wide lock. LocalUserAppDataPath tries the deployment data directory
' first and otherwise falls back to GetDataPath. ToLogString calls itself for each inner
' exception, increasing the indent by one level each time.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Deployment.Application
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Module HelperFunctions

    ''' <summary>
    ''' Shared by GetDataPath and GetSpecialFolderPath so that concurrent callers do not run the
    ''' exists-then-create check at the same time.
    ''' </summary>
    Private ReadOnly internalSyncObject As New Object()

    ''' <summary>
    ''' Gibt die Description des Enumstrings zurueck.
    ''' </summary>
    ''' <param name="enumConstant">Die Enum-Konstante.</param>
    Public Function GetEnumDescription(enumConstant As [Enum]) As String
        If enumConstant Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein!", NameOf(enumConstant))
        ' ToString gives a member name only for a defined single value; an undefined value such as
        ' 99, or a flags combination such as "A, B", has no matching field, so the method returns
        ' Nothing.
        Dim fieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fieldInfo Is Nothing Then Return Nothing
        Dim attribArray As DescriptionAttribute() = DirectCast(fieldInfo.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())

        If attribArray.Length > 0 Then
            Return attribArray(0).Description
        End If

        ' Members without a DescriptionAttribute fall back to their plain name.
        Return enumConstant.ToString()
    End Function
    ''' <summary>
    ''' Gibt die Description der Enumstring als String-Array zurück.
    ''' </summary>
    ''' <param name="enumType">Enum type.</param>
    Public Function GetEnumDescriptions(enumType As Type) As String()
        ' Starts empty so UBound is -1 and the first ReDim creates index 0; an enum with no
        ' members returns a zero-length array.
        Dim result As String() = New String() {}
        For Each itm As [Enum] In [Enum].GetValues(enumType)
            ReDim Preserve result(UBound(result) + 1)
            result(UBound(result)) = GetEnumDescription(itm)
        Next
        Return result
    End Function


    ''' <summary>
    ''' Calls are removed from non-DEBUG builds, so the check costs nothing in release.
    ''' </summary>
    <Conditional("DEBUG")>
    <DebuggerStepThrough()>
    Public Sub VerifyPropertyName(propertyName As String, component As Object)

        ' A missing component always throws, whatever ThrowOnInvalidPropertyName holds; a bad name
        ' throws only when that flag is True.
        If component Is Nothing Then Throw New ArgumentNullException(NameOf(component))

        If propertyName Is Nothing OrElse String.IsNullOrEmpty(propertyName) OrElse
            TypeDescriptor.GetProperties(component.GetType())(propertyName) Is Nothing Then

            Dim msg = "OnPropertyChanged/OnPropertyChanging: Invalid property name: " + propertyName
            If ThrowOnInvalidPropertyName Then
                Throw New InvalidOperationException(msg)
            End If
        End If
    End Sub
    Private Property ThrowOnInvalidPropertyName() As Boolean

    Public Function GetPropertyNames(type As Type, bindingAttr As System.Reflection.BindingFlags) As ReadOnlyCollection(Of String)
        If type Is Nothing Then Throw New ArgumentNullException(NameOf(type))
        Dim coll As Collection(Of String) = New Collection(Of String)
        For Each propInfo As System.Reflection.PropertyInfo In type.GetProperties(bindingAttr)
            coll.Add(propInfo.Name)
        Next
        ' Wrapped read-only so callers cannot alter the list of names.
        Return New ReadOnlyCollection(Of String)(coll)
    End Function

    ''' <summary>
    ''' Gets the local app data path.
    ''' </summary>
    Public ReadOnly Property LocalUserAppDataPath As String
        Get
            ' Any exception from the deployment check is swallowed except security and critical
            ' ones, so a failed lookup still yields the local folder below.
            Try
                If IsNetworkDeployed() Then
                    Dim dataDirectory = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
                    If dataDirectory IsNot Nothing Then Return dataDirectory
                End If
            Catch e As Exception
                If IsSecurityOrCriticalException(e) Then Throw
            End Try
            ' Result has the form LocalApplicationData\Company\Product and the folder exists on
            ' return.
            Return GetDataPath(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        End Get
    End Property
    ''' <summary>
    ''' Kept apart so that a missing ClickOnce (System.Deployment, e.g. under Mono) fails inside the
    ''' caller's Try (LocalUserAppDataPath here and in Ixtelix.Utilities.HelpFunc).
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Function IsNetworkDeployed() As Boolean
        Return ApplicationDeployment.IsNetworkDeployed
    End Function
    Private Function GetDataPath(basePath As String) As String
        Const FolderPathFormat As String = "{0}\{1}\{2}"
        Dim companyName As String = Application.CompanyName
        Dim productName As String = Application.ProductName
        ' Builds a character class from the escaped invalid file-name characters, so each one is
        ' deleted, e.g. "A/B" becomes "AB".
        Dim invalidFilenameCharsRex As Regex = New Regex(String.Format("[{0}]", Regex.Escape(New String(Path.GetInvalidFileNameChars()))), RegexOptions.Compiled)
        companyName = invalidFilenameCharsRex.Replace(companyName, String.Empty).Trim()
        productName = invalidFilenameCharsRex.Replace(productName, String.Empty).Trim()
        ' The names come from the running Windows Forms application; if both clean to empty
        ' strings, the path ends in two separators.
        Dim dataPath As String = String.Format(System.Globalization.CultureInfo.CurrentCulture, FolderPathFormat, basePath, companyName, productName)

        SyncLock (internalSyncObject)

            If Not Directory.Exists(dataPath) Then Directory.CreateDirectory(dataPath)

        End SyncLock

        Return dataPath
    End Function
    Private Function IsCriticalException(ex As Exception) As Boolean
        Return TypeOf ex Is NullReferenceException _
            OrElse TypeOf ex Is StackOverflowException _
            OrElse TypeOf ex Is OutOfMemoryException _
            OrElse TypeOf ex Is System.Threading.ThreadAbortException _
            OrElse TypeOf ex Is IndexOutOfRangeException _
            OrElse TypeOf ex Is AccessViolationException
    End Function
    ''' <summary>
    ''' Decides which exceptions LocalUserAppDataPath lets through instead of falling back to the
    ''' default folder.
    ''' </summary>
    Private Function IsSecurityOrCriticalException(ex As Exception) As Boolean
        Return TypeOf ex Is SecurityException OrElse IsCriticalException(ex)
    End Function
    ''' <summary>
    ''' Gets the special folder path combined with Company/Product.
    ''' </summary>
    Public Function GetSpecialFolderPath(folder As Environment.SpecialFolder, fallbackType As Type) As String

        ' DoNotVerify returns the path even when the folder is absent; CreateDirectory below then
        ' creates the whole chain.
        Dim basePath As String = Environment.GetFolderPath(folder, Environment.SpecialFolderOption.DoNotVerify)
        'ini
        Dim companyName As String = GetAssemblyAttribute(Of AssemblyCompanyAttribute)(Function(a) a.Company, fallbackType)
        Dim productName As String = GetAssemblyAttribute(Of AssemblyProductAttribute)(Function(a) a.Product, fallbackType)

        ' Placeholders keep the path from collapsing when an assembly has no company or product
        ' attribute.
        If String.IsNullOrWhiteSpace(companyName) Then companyName = "UnknownCompany"
        If String.IsNullOrWhiteSpace(productName) Then productName = "UnknownProduct"

        Dim invalidFilenameCharsRex As Regex = New Regex(String.Format("[{0}]", Regex.Escape(New String(Path.GetInvalidFileNameChars()))), RegexOptions.Compiled)
        companyName = invalidFilenameCharsRex.Replace(companyName, "").Trim()
        productName = invalidFilenameCharsRex.Replace(productName, "").Trim()

        ' Path.Combine inserts separators as needed, unlike the fixed format used in GetDataPath.
        Dim dataPath As String = Path.Combine(basePath, companyName, productName)

        SyncLock internalSyncObject
            'erzeugen/prüfen
            If Not Directory.Exists(dataPath) Then Directory.CreateDirectory(dataPath)
        End SyncLock

        Return dataPath
    End Function
    ''' <summary>
    ''' Gets the assembly attribute.
    ''' </summary>
    Private Function GetAssemblyAttribute(Of T As Attribute)(getter As Func(Of T, String), fallbackType As Type) As String
        ' The entry assembly can be Nothing in hosted or test processes, so fallbackType's
        ' assembly supplies the attributes instead.
        Dim currentAsm = If(Assembly.GetEntryAssembly, fallbackType.Assembly)
        Dim attr As T = CType(currentAsm.GetCustomAttributes(GetType(T), False).FirstOrDefault, T)
        If Not attr Is Nothing Then
            Return getter(attr)
        Else
            ' An empty string here is replaced by a placeholder in GetSpecialFolderPath.
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Start times keyed by label; created on first use in CalcTime.
    ''' </summary>
    Private lastTimes As System.Collections.Generic.Dictionary(Of String, Date)

    <Conditional("DEBUG")>
    <DebuggerStepThrough()>
    Public Sub CalcTime(text As String, start As Boolean, isDbgActive As Boolean)
        ' Runs only in DEBUG builds, and then only when the caller passes isDbgActive True.
        If Not isDbgActive Then Return

        If lastTimes Is Nothing Then lastTimes = New System.Collections.Generic.Dictionary(Of String, Date)
        If start Then
            ' A repeated start with the same label overwrites the earlier time.
            If Not lastTimes.ContainsKey(text) Then lastTimes.Add(text, Date.Now) Else lastTimes(text) = Date.Now
        Else
            If lastTimes.ContainsKey(text) Then
                Dim now = Date.Now
                Dim ret = text & ": " & lastTimes(text).ToString("HH:mm:ss.fff") & " - " & now.ToString("HH:mm:ss.fff")
                ' CInt rounds half to even, so 1500 ms and 2500 ms both show as 2 sec.
                ret &= " : " & CInt(now.Subtract(lastTimes(text)).TotalMilliseconds).ToString
                ret &= " = " & CInt(now.Subtract(lastTimes(text)).TotalSeconds).ToString() & " sec"
                ret &= " = " & CInt(now.Subtract(lastTimes(text)).TotalMinutes).ToString() & " min"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gets the app info.
    ''' </summary>
    Public Function GetAppInfo() As String
        Dim result As StringBuilder = New StringBuilder()
        Dim currentAsm = Assembly.GetEntryAssembly
        ' Null-conditional because the entry assembly can be Nothing; AppendLine then writes only
        ' a line break.
        Dim asmName = currentAsm?.GetName

        Dim fvi = FileVersionInfo.GetVersionInfo(Process.GetCurrentProcess.MainModule.FileName)
        Dim ver As Version = Nothing
        ' FileVersion is free text and may not parse, so the numeric parts rebuild the version.
        If Not Version.TryParse(fvi.FileVersion, ver) Then ver = New Version(fvi.FileMajorPart, fvi.FileMinorPart, fvi.FileBuildPart, fvi.FilePrivatePart)

        result.AppendLine(asmName?.Name)
        result.AppendLine(fvi.LegalCopyright)

        result.Append("Version ")
        result.Append(ver.ToString)
        result.Append(" Build ")
        result.AppendLine(ver.Build.ToString)

        ' Ends with an 80-dash separator and no trailing line break.
        result.Append(StrDup(80, "-"c))

        Return result.ToString
    End Function
    ''' <summary>
    ''' Gets the app version.
    ''' </summary>
    Public Function GetAppVersion() As String
        Dim fvi = FileVersionInfo.GetVersionInfo(Process.GetCurrentProcess.MainModule.FileName)
        Return String.Format("V{0}.{1}.{2}.{3} Build {2}", fvi.FileMajorPart, fvi.FileMinorPart, fvi.FileBuildPart, fvi.FilePrivatePart)
    End Function
    ''' <summary>
    ''' Gets the name of the app.
    ''' </summary>
    Public Function GetAppProductName() As String
        Try
            ' Reads the product name of the assembly holding this code, not the entry assembly.
            Dim result = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).ProductName
            Return FileExtensions.ValidateFilename(result, False, ChrW(0))
        Catch ex As Exception
            ' Any failure, including a missing location or product name, yields "Unknown".
            Return "Unknown"
        End Try
    End Function

    ''' <summary>
    ''' Gets the name of the main module.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetMainModuleName() As String
        Try
            Return Process.GetCurrentProcess.MainModule.ModuleName
        Catch ex As Exception
            Return "Unknown"
        End Try
    End Function

    ''' <summary>
    ''' Returns a string that represents a current Exception. 
    ''' </summary>
    Public Function ToLogString(ex As Exception, Optional indent As Integer = 0) As String
        ' Returning Nothing lets the recursive call below end cleanly.
        If ex Is Nothing Then Return Nothing
        Dim logtext As New StringBuilder
        'Message and Exception
        If indent > 0 Then logtext.Append(StrDup(indent * 2, " "c))
        logtext.Append("Message: ")
        logtext.AppendLine(ex.Message)
        If indent > 0 Then logtext.Append(StrDup(indent * 2, " "c))
        logtext.Append("Exception: ")
        logtext.Append(ex.GetType.Name)

        'Stacktrace
        Dim frames = New Diagnostics.StackTrace(ex, True).GetFrames()
        ' An exception that was never thrown has no frames, so only message and type are written.
        If Not frames Is Nothing AndAlso frames.Length > 0 Then
            logtext.AppendLine()
            Dim count As Integer = 0
            For Each frame As Diagnostics.StackFrame In frames
                count += 1
                If indent > 0 Then logtext.Append(StrDup(indent * 2, " "c))
                logtext.Append("Type: ")
                logtext.AppendLine(frame.GetMethod()?.DeclaringType?.FullName)
                If indent > 0 Then logtext.Append(StrDup(indent * 2, " "c))
                logtext.Append(frame.GetMethod().MemberType.ToString())
                logtext.Append(": ")
                logtext.Append(frame.GetMethod().ToString())
                ' File and line number appear only when debug symbols are available.
                If frame.HasSource Then
                    logtext.AppendLine()
                    If indent > 0 Then logtext.Append(StrDup(indent * 2, " "c))
                    logtext.Append("File: ")
                    logtext.AppendLine(frame.GetFileName())
                    If indent > 0 Then logtext.Append(StrDup(indent * 2, " "c))
                    logtext.Append("Linenumber: ")
                    logtext.Append(frame.GetFileLineNumber().ToString())
                End If
                ' A line break goes between frames but not after the last, so the caller decides
                ' what follows.
                If Not count = frames.Length Then logtext.AppendLine()
            Next
        End If

        'Recursion
        If Not ex.InnerException Is Nothing Then
            logtext.AppendLine()
            logtext.AppendLine()
            If indent > 0 Then logtext.Append(StrDup(indent * 2, " "c))
            logtext.AppendLine("Inner Exception:")
            ' The inner exception is formatted one level deeper and appended after a blank line.
            logtext.Append(ToLogString(ex.InnerException, indent + 1))
        End If

        Return logtext.ToString
    End Function
End Module
