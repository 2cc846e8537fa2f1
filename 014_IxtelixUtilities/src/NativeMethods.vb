Imports System.Runtime.InteropServices, System.Security

Friend NotInheritable Class NativeMethods

    <SecurityCritical()>
    Friend Structure SHFILEINFO
        <SecurityCritical()>
        Public hIcon As System.IntPtr ' : handle to the icon that represents the file
        <SecurityCritical()>
        Public iIcon As Integer ' : index of the icon image within the system image list
        <SecurityCritical()>
        Public dwAttributes As UInteger
        ''' <summary>
        ''' Both strings are marshaled as fixed-length character buffers stored inline in the
        ''' structure, 260 and 80 characters, so its layout matches the native one.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        <SecurityCritical()>
        Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
        <SecurityCritical()>
        Public szTypeName As String
    End Structure

    ''' <summary>
    ''' The structure is passed ByRef so the native call writes its results back into it;
    ''' cbSizeFileInfo gives the native side its size.
    ''' </summary>
    <DllImport("shell32.dll")>
    <SecurityCritical()>
    Friend Shared Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As UInteger, ByRef psfi As SHFILEINFO, ByVal cbSizeFileInfo As UInteger, ByVal uFlags As UInteger) As IntPtr
    End Function

    ''' <summary>
    ''' A private constructor stops instantiation, since the class holds only shared declarations.
    ''' </summary>
    <SecurityCritical()>
    Private Sub New()
    End Sub
End Class
