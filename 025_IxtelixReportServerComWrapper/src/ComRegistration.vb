Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Registers a COM-visible Windows Forms UserControl as an ActiveX control. regasm creates the
''' class entry HKCR\CLSID\{ClassId} and calls the ComRegisterFunction of the control, which hands
''' on to RegisterControl for the keys an ActiveX container looks for (Control, MiscStatus,
''' TypeLib, Version, ToolboxBitmap32).
''' </summary>
Friend Module ComRegistration

    ''' <summary>
    ''' OLEMISC_RECOMPOSEONRESIZE, CANTLINKINSIDE, INSIDEOUT, ACTIVATEWHENVISIBLE and
    ''' SETCLIENTSITEFIRST.
    ''' </summary>
    Private Const MiscStatus As Integer = 1 Or 16 Or 128 Or 256 Or 131072

    Private Function ClsidKeyName(t As Type) As String
        Return "CLSID\" & t.GUID.ToString("B").ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Name and value of each key, the default value only.
    ''' </summary>
    Private Function ControlKeys(t As Type, codeBasePath As String, bitmapId As String) As List(Of KeyValuePair(Of String, String))
        Dim libId = TryCast(Attribute.GetCustomAttribute(t.Assembly, GetType(GuidAttribute)), GuidAttribute)
        Dim typeLib = If(libId IsNot Nothing, New Guid(libId.Value), Marshal.GetTypeLibGuidForAssembly(t.Assembly))
        Dim version = t.Assembly.GetName().Version
        Return New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("Control", Nothing),
            New KeyValuePair(Of String, String)("MiscStatus", MiscStatus.ToString()),
            New KeyValuePair(Of String, String)("TypeLib", typeLib.ToString("B").ToUpperInvariant()),
            New KeyValuePair(Of String, String)("Version", version.Major & "." & version.Minor),
            New KeyValuePair(Of String, String)("ToolboxBitmap32", codeBasePath & ", " & bitmapId)}
    End Function

    Public Sub RegisterControl(t As Type, bitmapId As String)
        If t Is Nothing Then Throw New ArgumentNullException(NameOf(t))

        Using clsidKey = Registry.ClassesRoot.CreateSubKey(ClsidKeyName(t))
            For Each entry In ControlKeys(t, t.Assembly.Location, bitmapId)
                Using subKey = clsidKey.CreateSubKey(entry.Key)
                    If entry.Value IsNot Nothing Then subKey.SetValue("", entry.Value, RegistryValueKind.String)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Removes only the keys RegisterControl wrote; regasm removes the class entry itself.
    ''' </summary>
    Public Sub UnregisterControl(t As Type)
        If t Is Nothing Then Throw New ArgumentNullException(NameOf(t))

        Using clsidKey = Registry.ClassesRoot.OpenSubKey(ClsidKeyName(t), True)
            If clsidKey Is Nothing Then Exit Sub
            For Each name In {"Control", "MiscStatus", "TypeLib", "Version", "ToolboxBitmap32"}
                clsidKey.DeleteSubKeyTree(name, False)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The same keys as RegisterControl in .reg file form (regasm /regfile); the bitmap is taken
    ''' from customCodeBasePath when one is given.
    ''' </summary>
    Public Function RegFileGenControl(t As Type, customCodeBasePath As String, bitmapId As String) As String
        If t Is Nothing Then Throw New ArgumentNullException(NameOf(t))

        Dim codeBase = If(String.IsNullOrEmpty(customCodeBasePath), t.Assembly.Location, customCodeBasePath)
        Dim text As New StringBuilder()
        For Each entry In ControlKeys(t, codeBase, bitmapId)
            text.AppendLine("[HKEY_CLASSES_ROOT\" & ClsidKeyName(t) & "\" & entry.Key & "]")
            If entry.Value IsNot Nothing Then text.AppendLine("@=""" & entry.Value.Replace("\", "\\") & """")
            text.AppendLine()
        Next
        Return text.ToString()
    End Function

End Module
