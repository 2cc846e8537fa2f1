' Static helpers for a Windows Forms program, grouped by topic: switching a whole control tree to
' editable, read-only or view-only, argument guards, path conversions, forced deletion of folders
' and files, SID and account name translation, bitmap downscaling, a per-user data folder, and
' file type descriptions from the registry or the shell. The methods do not call each other across
' groups. GetRelativePath and GetFileExtensionExplorerDescription both use the file attribute
' constants. The lock object is the only mutable shared state, and it guards folder creation in
' GetDataPath.
Imports System.IO, System.IO.Path, System.Text, System.Windows.Forms, System.Globalization, System.Threading, System.Drawing.Drawing2D
Imports System.Security, Microsoft.Win32, System.Deployment.Application, System.Runtime.InteropServices
Imports System.Security.AccessControl, System.Security.Principal

Public NotInheritable Class HelpFunc

    ''' <summary>
    ''' Together with NotInheritable this leaves only the Shared members usable.
    ''' </summary>
    Private Sub New()
        'Class can not be used
    End Sub

    ''' <summary>
    ''' Walks the control tree depth first. Matching text boxes get ReadOnly while the other matched
    ''' types get Enabled. A control whose Tag reads "NotEnableDisable" (any case) is skipped
    ''' together with its whole subtree, because the recursion sits inside the same If.
    ''' </summary>
    Public Shared Sub EnableDisableControl(ByVal controls As Control.ControlCollection, ByVal enable As Boolean)
        If Not controls Is Nothing AndAlso controls.Count > 0 Then
            For Each c As Control In controls
                Dim sTag As String = ""
                If Not c.Tag Is Nothing Then
                    sTag = c.Tag.ToString
                End If
                If Not sTag.Equals("NotEnableDisable", StringComparison.OrdinalIgnoreCase) Then
                    Dim current_type As Type = c.GetType
                    ' Types are compared exactly, so a class derived from TextBox or the others is
                    ' not switched, but its child controls are still visited.
                    If current_type = GetType(TextBox) Then
                        CType(c, TextBox).ReadOnly = Not enable
                    ElseIf current_type = GetType(ComboBox) Then
                        CType(c, ComboBox).Enabled = enable
                    ElseIf current_type = GetType(CheckBox) Then
                        CType(c, CheckBox).Enabled = enable
                    ElseIf current_type = GetType(PropertyGrid) Then
                        CType(c, PropertyGrid).Enabled = enable
                    End If
                    EnableDisableControl(c.Controls, enable)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' One-way switch to view only; nothing here turns it back. Unlike EnableDisableControl, text
    ''' boxes are disabled rather than made read-only, and the Tag exclusion is not honored. The
    ''' Extended button, check box and radio button types instead stay enabled when their NotDisable
    ''' flag is set.
    ''' </summary>
    Public Shared Sub ViewOnly(ByVal controls As Control.ControlCollection)
        If Not controls Is Nothing AndAlso controls.Count > 0 Then
            For Each c As Control In controls
                Dim current_type As Type = c.GetType
                If current_type = GetType(TextBox) Then
                    CType(c, TextBox).Enabled = False
                ElseIf current_type = GetType(ComboBox) Then
                    CType(c, ComboBox).Enabled = False
                ElseIf current_type = GetType(CheckBox) Then
                    CType(c, CheckBox).Enabled = False
                ElseIf current_type = GetType(ExtendedCheckBox) Then
                    If Not CType(c, ExtendedCheckBox).NotDisable Then
                        CType(c, ExtendedCheckBox).Enabled = False
                    End If
                ElseIf current_type = GetType(Button) Then
                    CType(c, Button).Enabled = False
                ElseIf current_type = GetType(ExtendedButton) Then
                    If Not CType(c, ExtendedButton).NotDisable Then
                        CType(c, ExtendedButton).Enabled = False
                    End If
                ElseIf current_type = GetType(RadioButton) Then
                    CType(c, RadioButton).Enabled = False
                ElseIf current_type = GetType(ExtendedRadioButton) Then
                    If Not CType(c, ExtendedRadioButton).NotDisable Then
                        CType(c, ExtendedRadioButton).Enabled = False
                    End If
                ElseIf current_type = GetType(DataGridView) Then
                    CType(c, DataGridView).ReadOnly = True
                ElseIf current_type = GetType(ExtendedDataGridView) Then
                    CType(c, ExtendedDataGridView).ReadOnly = True
                End If

                ' BaseType looks only one level up, so only direct subclasses of
                ' ExtendedUserControl get ViewOnly; their children are still visited on the next
                ' line.
                If c.GetType().BaseType = GetType(ExtendedUserControl) Then
                    CType(c, ExtendedUserControl).ViewOnly = True
                End If

                ViewOnly(c.Controls)
            Next
        End If
    End Sub
#Region "Checks for Null or Empty and Trim String"
    Public Shared Sub CheckForNull(ByVal var As Object, ByVal varName As String)
        If var Is Nothing Then Throw New ArgumentNullException(varName)
    End Sub
    ''' <summary>
    ''' Trimming affects only the local copy; the caller's string is unchanged. With trim, "  "
    ''' becomes empty and throws; without trim it passes.
    ''' </summary>
    Public Shared Sub CheckStringForNullOrEmpty(ByVal stringVar As String, ByVal stringVarName As String, ByVal trim As Boolean)
        CheckForNull(stringVar, stringVarName)
        If trim Then stringVar = stringVar.Trim()
        If stringVar.Length = 0 Then Throw New ArgumentException("Der String muss mindestens ein Zeichen enthalten.", stringVarName)
    End Sub
    ''' <summary>
    ''' Overload without trimming, so a whitespace-only string is accepted.
    ''' </summary>
    Public Shared Sub CheckStringForNullOrEmpty(ByVal stringVar As String, ByVal stringVarName As String)
        CheckStringForNullOrEmpty(stringVar, stringVarName, False)
    End Sub

#End Region

#Region "Enviroment Varible"
    ''' <summary>
    ''' Replaces a leading program files folder with its %variable% token, for example "C:\Program
    ''' Files (x86)\App\a.exe" becomes "%ProgramFiles(x86)%\App\a.exe"; other paths come back
    ''' unchanged.
    ''' </summary>
    Public Shared Function FindEnvironmentVariable(ByVal srcPath As String) As String

        Dim retVal As String = ""

        If Environment.Is64BitOperatingSystem Then
            ' The x86 folder is tried first because "C:\Program Files" is also a prefix of
            ' "C:\Program Files (x86)" and would otherwise give "%ProgramFiles% (x86)\...".
            Dim win = Environment.GetEnvironmentVariable("ProgramFiles(x86)", EnvironmentVariableTarget.Process)
            If Not win Is Nothing AndAlso srcPath.StartsWith(win, StringComparison.OrdinalIgnoreCase) Then
                retVal = "%ProgramFiles(x86)%" & srcPath.Substring(win.Length)
            Else
                win = Environment.GetEnvironmentVariable("ProgramFiles", EnvironmentVariableTarget.Process)
                If Not win Is Nothing AndAlso srcPath.StartsWith(win, StringComparison.OrdinalIgnoreCase) Then
                    retVal = "%ProgramFiles%" & srcPath.Substring(win.Length)
                Else
                    retVal = srcPath
                End If
            End If
        Else
            Dim win = Environment.GetEnvironmentVariable("ProgramFiles", EnvironmentVariableTarget.Process)
            If Not win Is Nothing AndAlso srcPath.StartsWith(win, StringComparison.OrdinalIgnoreCase) Then
                retVal = "%ProgramFiles%" & srcPath.Substring(win.Length)
            Else
                retVal = srcPath
            End If
        End If

        Return retVal
    End Function

#End Region

#Region "PathRelativePathTo"
    Private Const MAX_PATH As Integer = 260
    ''' <summary>
    ''' Attribute flags that tell the shell calls whether a path names a folder or a file.
    ''' </summary>
    Private Const FILE_ATTRIBUTE_DIRECTORY As Integer = &H10
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80

    ''' <summary>
    ''' ANSI entry point; the result is written into relPath, so the caller must give a buffer large
    ''' enough for a path.
    ''' </summary>
    <DllImport("shlwapi.dll", EntryPoint:="PathRelativePathToA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    <SecurityCritical()>
    Private Shared Function PathRelativePathTo(ByVal relPath As StringBuilder, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pathFrom As String, ByVal attrFrom As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pathTo As String, ByVal attrTo As Integer) As Boolean
    End Function
#End Region

#Region "DeleteFolderAndFiles"
    ''' <summary>
    ''' Deletes depth first: subfolders, then files through ForceDeleteFile so read-only files can
    ''' go, then the folder itself. A blank or nonexistent path is ignored silently.
    ''' </summary>
    Public Shared Sub ForceDeleteFolder(ByVal folderPath As String)
        If Not String.IsNullOrWhiteSpace(folderPath) AndAlso Directory.Exists(folderPath) Then
            Dim dir As DirectoryInfo = New DirectoryInfo(folderPath)

            For Each i As DirectoryInfo In dir.GetDirectories()
                ForceDeleteFolder(i.FullName)
            Next

            For Each i As FileInfo In dir.GetFiles()
                ForceDeleteFile(i.FullName)
            Next

            ' The folder is normally empty by now; the recursive flag still removes entries added
            ' in the meantime.
            dir.Delete(True) 'Try to delete folder
        End If
    End Sub

    Public Shared Sub ForceDeleteFile(ByVal filePath As String)
        If Not String.IsNullOrWhiteSpace(filePath) AndAlso File.Exists(filePath) Then
            Dim attributes As FileAttributes = File.GetAttributes(filePath)
            ' ReadOnly is cleared first; if Hidden is also set, both are cleared from the original
            ' value. Example: ReadOnly|Hidden|Archive becomes Hidden|Archive, then Archive. A file
            ' that is only Hidden is left as is.
            If (attributes And FileAttributes.ReadOnly) > 0 Then
                File.SetAttributes(filePath, attributes Xor FileAttributes.ReadOnly)
                If (attributes And FileAttributes.Hidden) > 0 Then
                    File.SetAttributes(filePath, attributes Xor FileAttributes.ReadOnly Xor FileAttributes.Hidden)
                End If
            End If
            File.Delete(filePath)   'Try to delete file
        End If
    End Sub

#End Region

#Region "Account SID <> Username"

    ''' <summary>
    ''' Translation throws IdentityNotMappedException when the SID or account cannot be mapped; a
    ''' malformed SID string throws ArgumentException.
    ''' </summary>
    Public Shared Function SidToUsername(ByVal sid As String) As String
        Dim sidService As SecurityIdentifier = New SecurityIdentifier(sid)
        Return sidService.Translate(GetType(NTAccount)).Value
    End Function
    Public Shared Function UsernameToSid(ByVal Username As String) As String
        Dim ntUsername As NTAccount = New NTAccount(Username)
        Return ntUsername.Translate(GetType(SecurityIdentifier)).Value
    End Function

#End Region


    ''' <summary>
    ''' Creates a relative path from one file or folder to another.
    ''' </summary>
    ''' <param name="pathFrom">Contains the directory that defines the start of the relative path.</param>
    ''' <param name="pathFromIsDirectory">A Boolean   value  that specifies whether pathFrom   is a directory. Specify true if PathFrom
    ''' is a directory and false if it is a file. </param>
    ''' <param name="pathTo">absolute path.</param>
    ''' <param name="pathToIsDirectory">A Boolean   value  that specifies whether pathTo   is a directory. Specify true if PathTo
    ''' is a directory and false if it is a file.</param>
    ''' <returns>If function succeeds, returns a string containing the relative path between the two paths. The function returns the
    ''' path specified by pathTo if the paths are on different drives or on different network devices.</returns>
    <SecurityCritical()>
    Public Shared Function GetRelativePath(ByVal pathFrom As String, ByVal pathFromIsDirectory As Boolean, ByVal pathTo As String, ByVal pathToIsDirectory As Boolean) As String
        ' 300 characters is more than MAX_PATH, so the API result fits.
        Dim sb As StringBuilder = New StringBuilder(300)
        Dim attrFrom As Integer = FILE_ATTRIBUTE_NORMAL
        Dim attrTo As Integer = FILE_ATTRIBUTE_NORMAL
        If pathFromIsDirectory Then
            attrFrom = FILE_ATTRIBUTE_DIRECTORY
        End If
        If pathToIsDirectory Then
            attrTo = FILE_ATTRIBUTE_DIRECTORY
        End If
        Try
            ' The API returns False when no relative path exists, for example across drives; the
            ' target is then returned unchanged.
            If Not PathRelativePathTo(sb, pathFrom, attrFrom, pathTo, attrTo) Then
                Return pathTo
            End If
        Catch ex As DllNotFoundException
            ' No shlwapi (e.g. Mono): the same result through Uri, ".\" before a path that stays below.
            Dim relative As Uri = New Uri(If(pathFromIsDirectory, pathFrom.TrimEnd("\"c) & "\", pathFrom)).MakeRelativeUri(New Uri(pathTo))
            ' A different drive or host gives an absolute Uri or one with a colon, which cannot be
            ' relative, so pathTo is returned.
            If relative.IsAbsoluteUri OrElse relative.OriginalString.Contains(":") Then Return pathTo
            ' Unescaping turns "%20" back into spaces. Example: from "C:\a" to "C:\a\b\c.txt"
            ' gives "b/c.txt", then ".\b\c.txt". A target of "C:\x\y.txt" gives "..\x\y.txt",
            ' which is kept as is.
            Dim result As String = Uri.UnescapeDataString(relative.ToString()).Replace("/"c, "\"c)
            Return If(result.StartsWith("..", StringComparison.Ordinal), result, ".\" & result)
        End Try

        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Create an absolute path using a absolute or relative path
    '''     some relativePath can look like "..\Setup.XML"
    '''     While referencePath is always an absolute directory path
    ''' </summary>
    ''' <param name="referencePath">can also be an absolute file path, as long as some portion at the end of that path is a directory part that will be ignored</param>
    ''' <param name="relativePath">an absolute path, or a relative path starting with "."</param>
    Public Shared Function GetAbsolutePath(ByVal referencePath As String, ByVal relativePath As String) As String
        Dim result As String
        ' Only paths starting with "." are resolved; everything else, including a bare "sub\file",
        ' is returned as given. Example: "C:\App" and "..\Setup.XML" give "C:\App\..\Setup.XML",
        ' which GetFullPath turns into "C:\Setup.XML".
        If Not relativePath.StartsWith(".", StringComparison.OrdinalIgnoreCase) Then
            result = relativePath
        Else
            If Not referencePath.EndsWith("\", StringComparison.OrdinalIgnoreCase) Then
                referencePath = referencePath & "\"
            End If
            result = GetFullPath(referencePath & relativePath)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the path unchanged if its pixel width in TextFont is below Length. Otherwise it
    ''' keeps as many leading segments as fit, followed by "...\" and the last segment, for example
    ''' "C:\a\...\file.txt".
    ''' </summary>
    Public Shared Function PathShorten(ByVal Path As String, ByVal Length As Integer, ByVal TextFont As Font) As String
        Dim parts As String() = Split(Path, "\")
        Dim sb As New StringBuilder(Path.Length)
        Dim SolutionValue As String = parts(parts.Length - 1)
        Dim OutPut As String = ""
        If TextRenderer.MeasureText(Path, TextFont).Width < Length Then
            Return Path
        End If
        For i As Integer = 0 To parts.Length - 1
            sb.Append(parts(i) & "\")
            ' Stops at the first candidate that is too wide and returns the last one that fit; if
            ' even "C:\...\file.txt" is too wide, the empty string is returned.
            If TextRenderer.MeasureText(sb.ToString & "...\" & SolutionValue, TextFont).Width >= Length Then
                Return OutPut
            End If
            OutPut = sb.ToString & "...\" & SolutionValue
        Next
        Return OutPut
    End Function

    ''' <summary>
    ''' Scales the bitmap to fit inside maxWidth by maxHeight while keeping its aspect ratio. It
    ''' does so only when a side is too large or bStretch is set, and bStretch also enlarges. When
    ''' scaled, the result is a new Bitmap; otherwise the same instance is returned.
    ''' </summary>
    Public Shared Function AutoSizeImage(ByVal oBitmap As Bitmap, ByVal maxWidth As Integer, ByVal maxHeight As Integer, Optional ByVal bStretch As Boolean = False) As Bitmap
        'size
        Dim iMaxAspect As Double = maxWidth / maxHeight
        'image
        Dim iWidth As Integer = oBitmap.Width
        Dim iHeight As Integer = oBitmap.Height
        Dim iCurAspect As Double = iWidth / iHeight
        'snow round
        If oBitmap.Width > maxWidth Or oBitmap.Height > maxHeight Or bStretch Then
            ' The aspect ratios pick the limiting side. Example: 800x600 into 400x400 has 1.33 >
            ' 1, so height = 600 / (800 / 400) = 300 and width = 400. The Double results are
            ' rounded when stored in the Integer variables.
            If iCurAspect <= iMaxAspect Then
                'current image not ideal, its too tall ' correct for height
                iWidth = iWidth / (iHeight / maxHeight)
                iHeight = maxHeight
            Else
                'other wayaround
                iHeight = iHeight / (iWidth / maxWidth)
                iWidth = maxWidth
            End If
            'create new canvas
            Dim bmpTarget As New Bitmap(iWidth, iHeight)
            'stretch (using supplied canvas)
            Using g As Graphics = Graphics.FromImage(bmpTarget)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(oBitmap, New Rectangle(0, 0, iWidth, iHeight))
            End Using
            'return it
            Return bmpTarget
        Else
            Return oBitmap
        End If
    End Function

#Region "Application DataPath"
    ''' <summary>
    ''' Prefers the data directory set by a network deployment. Otherwise it uses
    ''' LocalApplicationData\Company\Product, created on first use.
    ''' </summary>
    Public Shared ReadOnly Property LocalUserAppDataPath As String
        Get
            ' First try to get the path via the network deployment.
            Try
                If Ixtelix.Core.HelperFunctions.IsNetworkDeployed() Then
                    Dim networkDataPath As String = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
                    If networkDataPath IsNot Nothing Then
                        Return networkDataPath
                    End If
                End If
            Catch e As Exception
                ' Other failures of the deployment check are swallowed so the local folder is
                ' used; security and critical exceptions still propagate.
                If IsSecurityOrCriticalException(e) Then
                    Throw
                End If
            End Try

            Return GetDataPath(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        End Get
    End Property

    Private Shared Function GetDataPath(ByVal basePath As String) As String
        Dim pathFormat As String = "{0}\{1}\{2}"

        Dim companyName = Application.CompanyName
        Dim productName = Application.ProductName

        Dim dataPath As String = String.Format(CultureInfo.CurrentCulture, pathFormat, basePath, companyName, productName)
        ' The lock keeps concurrent callers from interleaving the exists check and the creation.
        SyncLock internalSyncObject
            If Not Directory.Exists(dataPath) Then
                Directory.CreateDirectory(dataPath)
            End If
        End SyncLock

        Return dataPath
    End Function

    ''' <summary>
    ''' Exception types treated as unrecoverable, which LocalUserAppDataPath must not swallow.
    ''' </summary>
    Private Shared Function IsCriticalException(ByVal ex As Exception) As Boolean
        Return TypeOf ex Is NullReferenceException OrElse TypeOf ex Is StackOverflowException OrElse TypeOf ex Is OutOfMemoryException OrElse TypeOf ex Is Threading.ThreadAbortException OrElse TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is AccessViolationException
    End Function
    Private Shared Function IsSecurityOrCriticalException(ByVal ex As Exception) As Boolean
        Return TypeOf ex Is SecurityException OrElse IsCriticalException(ex)
    End Function


    ''' <summary>
    ''' One lock for the whole process, shared by every call of GetDataPath.
    ''' </summary>
    Private Shared internalSyncObject As New Object

#End Region

#Region "File Information"
    ''' <summary>
    ''' Two registry reads: the default value of ".ext" gives the file type key, and that key's
    ''' default value is the description. The extension is passed without a dot. An empty extension
    ''' gives an empty string, and a missing key surfaces as ArgumentNullException wrapping the
    ''' NullReferenceException.
    ''' </summary>
    Public Shared Function GetFileExtensionRegistredDescription(ByVal fileExt As String) As String
        Try
            If String.IsNullOrEmpty(fileExt) Then
                Return String.Empty
            Else
                Dim fileType As String = Registry.ClassesRoot.OpenSubKey("." & fileExt).GetValue("", "").ToString
                Return Registry.ClassesRoot.OpenSubKey(fileType).GetValue("", "").ToString
            End If
        Catch exNull As NullReferenceException
            Throw New ArgumentNullException("Extension not exists", exNull)
        End Try
    End Function

''' <summary>
''' Asks the shell for the type name using file attributes only, so no file has to exist. Any
''' failure yields an empty string.
''' </summary>
<SecurityCritical()>
    Public Shared Function GetFileExtensionExplorerDescription(ByVal fileExt As String) As String
        Try
            Dim fi As NativeMethods.SHFILEINFO = New NativeMethods.SHFILEINFO()

            'SHGFI_TYPENAME Or SHGFI_USEFILEATTRIBUTES
            NativeMethods.SHGetFileInfo(fileExt, FILE_ATTRIBUTE_NORMAL, fi, CType(System.Runtime.InteropServices.Marshal.SizeOf(fi), UInteger), &H410UI)

            Return fi.szTypeName
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

#End Region

End Class
