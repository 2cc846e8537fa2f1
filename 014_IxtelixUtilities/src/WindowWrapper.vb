''' <summary>
''' Wraps a raw integer window handle as an IWin32Window, so it can be passed where Windows Forms
''' expects an owner window.
''' </summary>
Public Class WindowWrapper
    Implements System.Windows.Forms.IWin32Window
    Private _hwnd As IntPtr

    Public Sub New(ByVal hwnd As Integer)
        _hwnd = New IntPtr(hwnd)
    End Sub

    Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return _hwnd
        End Get
    End Property
End Class
