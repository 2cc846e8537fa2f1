Imports System.Windows.Input

Module UIHelper

    ' A Cursor, kept as Object so that the module loads where WPF is missing (Mono).
    Private origCursor As Object
    Private waitCursorActive As Boolean

    Public Sub SetWaitCursor()
        ' The guard keeps a second call from saving the wait cursor as the original. Calls do
        ' not nest, so one RemoveWaitCursor ends the wait cursor.
        If waitCursorActive Then Return
        waitCursorActive = True
        origCursor = Mouse.OverrideCursor
        Mouse.OverrideCursor = Cursors.Wait
    End Sub

    Public Sub RemoveWaitCursor()
        If Not waitCursorActive Then Return
        waitCursorActive = False
        Mouse.OverrideCursor = origCursor
    End Sub

End Module
