' Keeps a shared list of open windows so that each window type is shown at most once, unless the
' caller opts out. OpenWindow either brings an existing window of the requested type forward, or
' creates, registers and shows a new one and attaches Closed and Loaded handlers.
' RemoveWindowFromList undoes that registration when the window closes. CloseAllWindows relies on
' that removal to tell whether each close actually happened.
Imports System.Windows
Imports Ixtelix.Windows.Tools

Public Class WindowManager

    Private Sub New()
    End Sub

#Region "Collection for opened wins"

    ''' <summary>
    ''' Created lazily by the property getter; OpenWindow adds only windows opened without
    ''' ignoreCheckIsOpen.
    ''' </summary>
    Private Shared _listOfOpenedWindows As List(Of Window)

    Public Shared Property ListOfOpenedWindows As List(Of Window)
        Get
            If _listOfOpenedWindows Is Nothing Then
                _listOfOpenedWindows = New List(Of Window)
            End If
            Return _listOfOpenedWindows
        End Get
        Set(value As List(Of Window))
            _listOfOpenedWindows = value
        End Set
    End Property

#End Region

    Public Shared Function OpenWindow(Of windowType As {Window, New})(Optional dataContext As Object = Nothing,
                                                                      Optional ignoreCheckIsOpen As Boolean = False,
                                                                      Optional title As String = "",
                                                                      Optional owner As Window = Nothing,
                                                                      Optional showDialog As Boolean = False) As Window

        UIHelper.SetWaitCursor()
        If ignoreCheckIsOpen = False Then
            ' The first registered window of the same type is restored from minimized and
            ' returned, and the dataContext, title, owner and showDialog arguments are then
            ' ignored.
            For Each win As Window In ListOfOpenedWindows
                If TypeOf win Is windowType Then
                    win.Activate()
                    win.WindowState = WindowState.Normal
                    win.Focus()
                    UIHelper.RemoveWaitCursor()
                    Return win
                End If
            Next
        End If

        Dim w As windowType = Activator.CreateInstance(Of windowType)()

        If String.IsNullOrEmpty(title) = False Then
            w.Title = title
        End If

        w.DataContext = dataContext

        ' Untracked windows are never reused and are not closed by CloseAllWindows.
        If ignoreCheckIsOpen = False Then
            ListOfOpenedWindows.Add(w)
        End If

        AddHandler w.Closed, AddressOf RemoveWindowFromList
        AddHandler w.Loaded, AddressOf Win_loaded

        If owner IsNot Nothing Then
            w.Owner = owner
        End If

        ' ShowDialog blocks until the window closes, so the wait cursor is cleared first and the
        ' window returned is already closed.
        If showDialog = True Then
            UIHelper.RemoveWaitCursor()
            w.ShowDialog()
        Else
            w.Show()
            UIHelper.RemoveWaitCursor()
        End If

        Return w
    End Function

    Private Shared Sub RemoveWindowFromList(sender As Object, e As EventArgs)
        Dim win As Window = TryCast(sender, Window)
        If win IsNot Nothing Then

            If win.DataContext IsNot Nothing Then
                win.DataContext = Nothing
            End If

            RemoveHandler win.Closed, AddressOf RemoveWindowFromList
            RemoveHandler win.Loaded, AddressOf Win_loaded
            ListOfOpenedWindows.Remove(win)
            win = Nothing
        End If
    End Sub


    Private Shared Sub Win_loaded(sender As Object, e As RoutedEventArgs)
        Dim win As Window = TryCast(sender, Window)
        If win IsNot Nothing Then
            win.Activate()
        End If
    End Sub

    Public Shared Function CloseAllWindows() As Boolean
        Dim counter As Integer = ListOfOpenedWindows.Count

        Dim frmCol As List(Of Window) = New List(Of Window)
        For Each frm As Window In ListOfOpenedWindows
            frmCol.Add(frm)
        Next

        ' Iterates a copy because each successful Close removes the window from
        ' ListOfOpenedWindows. Example: with 3 windows counter starts at 3; if the first close is
        ' cancelled the count stays 3, False is returned and the rest stay open.
        For Each win As Window In frmCol
            win.Focus()
            win.Activate()
            win.Close()
            If counter = ListOfOpenedWindows.Count Then
                'wenn zahl gleich dann wurde das Schliessen abgebrochen
                Return False
            Else
                counter = ListOfOpenedWindows.Count
            End If
        Next

        Return True

    End Function

End Class
