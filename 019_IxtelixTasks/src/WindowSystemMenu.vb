' Greys out or re-enables the Close entry of a WPF window's system menu through user32 calls.
' SetCloseButtonEnabled first moves to the window's dispatcher thread. It then applies the state
' at once if the native handle exists, or defers it to the window's SourceInitialized event. The
' enable and disable helpers only call it with a fixed flag.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop

Public Module WindowSystemMenu

    Private Const SC_CLOSE As UInt32 = &HF060UI
    Private Const MF_BYCOMMAND As UInt32 = &H0UI
    Private Const MF_ENABLED As UInt32 = &H0UI
    Private Const MF_GRAYED As UInt32 = &H1UI

    <DllImport("user32.dll")>
    Private Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr

    End Function

    <DllImport("user32.dll")>
    Private Function EnableMenuItem(ByVal hMenu As IntPtr, ByVal uIDEnableItem As UInt32, ByVal uEnable As UInt32) As Integer

    End Function

    <DllImport("user32.dll")>
    Private Function DrawMenuBar(ByVal hWnd As IntPtr) As Boolean

    End Function

    Public Sub SetCloseButtonEnabled(ByVal win As Window, ByVal enabled As Boolean)
        If win Is Nothing Then Throw New ArgumentNullException(NameOf(win))

        If Not win.Dispatcher.CheckAccess() Then
            ' Invoke blocks until the call has run on the UI thread, where the access check then
            ' passes.
            win.Dispatcher.Invoke(Sub() SetCloseButtonEnabled(win, enabled))
            Exit Sub
        End If

        If Not IsHandleReady(win) Then
            ' Warten, bis HWND verfügbar ist 
            Dim handler As EventHandler = Nothing
            ' The handler removes itself, so it runs once. Several calls before the handle exists
            ' each queue a handler, and the last one subscribed decides the final state.
            handler = Sub(_s, _e)
                          RemoveHandler win.SourceInitialized, handler
                          ApplyCloseButtonState(win, enabled)
                      End Sub
            AddHandler win.SourceInitialized, handler
        Else
            ApplyCloseButtonState(win, enabled)
        End If
    End Sub

    ''' <summary> 
    ''' Deaktiviert den Close-Button und den X, Alt-F4 (indem das SC_CLOSE-Menü graued wird) 
    ''' </summary> 
    Public Sub DisableCloseButton(ByVal win As Window)
        SetCloseButtonEnabled(win, False)
    End Sub

    Public Sub EnableCloseButton(ByVal win As Window)
        SetCloseButtonEnabled(win, True)
    End Sub

#Region "Helper Functions"
    Private Function IsHandleReady(ByVal win As Window) As Boolean
        ' The handle stays zero until the window's native source has been created.
        Return (New WindowInteropHelper(win)).Handle <> IntPtr.Zero

    End Function


    Private Sub ApplyCloseButtonState(ByVal win As Window, ByVal enabled As Boolean)
        Dim hWnd = (New System.Windows.Interop.WindowInteropHelper(win)).Handle

        If hWnd = IntPtr.Zero Then Exit Sub

        ' Passing False returns the window's own copy of the system menu, which can be modified.
        Dim hMenu = GetSystemMenu(hWnd, False)
        If hMenu = IntPtr.Zero Then Exit Sub

        Dim state As UInt32 = If(Not enabled, MF_GRAYED, MF_ENABLED)
        ' MF_BYCOMMAND identifies the item by its SC_CLOSE command id rather than its position;
        ' MF_ENABLED adds no bits.
        EnableMenuItem(hMenu, SC_CLOSE, MF_BYCOMMAND Or state)
        DrawMenuBar(hWnd)

    End Sub
#End Region

End Module
