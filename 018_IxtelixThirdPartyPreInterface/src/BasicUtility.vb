' Shared WPF helpers: a one-instance window factory, list conversion through a GenericConverter
' subclass, string formatting with "\n" markers, number parsing and DataGrid column builders. It
' also has a wait cursor whose module state needs each ActivateWaitCursor matched by a
' DeactivateWaitCursor.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input

Public Module BasicUtility

    ' A Cursor, typed Object so that the module also loads where WPF is missing (Mono).
    Private originCursor As Object
    Private waitCursorStack As Integer

    ''' <summary>
    ''' Makes a window only when the caller's variable is empty, and stores it there. Otherwise it
    ''' focuses the existing window and returns Nothing, and it keeps doing so until the caller
    ''' clears the variable.
    ''' </summary>
    Public Function GetSingeltonWindow(ByRef windowVariable As Window, ByVal title As String, ByVal height As Integer, ByVal width As Integer, Optional resize As ResizeMode = ResizeMode.CanMinimize) As Window
        If windowVariable IsNot Nothing Then
            windowVariable.Focus()
            Return Nothing
        Else
            Dim newWindow As New Window
            windowVariable = newWindow
            newWindow.Title = title
            newWindow.Height = height
            newWindow.Width = width
            newWindow.ResizeMode = resize
            Return newWindow
        End If
    End Function

    ''' <summary>
    ''' A fresh converter is made on each call, so a Nothing list yields an empty list.
    ''' </summary>
    Public Function ConvertAll(Of TOrigin, TTarget, TConverter As {New, GenericConverter(Of TOrigin, TTarget)})(originList As IEnumerable(Of TOrigin)) As IEnumerable(Of TTarget)
        Dim converter As New TConverter()
        converter.OriginList = originList
        Return converter.TargetList
    End Function

    Public Function FormatString(inputString As String, ParamArray args As Object()) As String
        Dim sb As New Text.StringBuilder
        ' Splits on the two characters backslash and n, not on a real newline. CRLF is then
        ' appended after every piece, the last one included, so "a\nb" becomes a, CRLF, b, CRLF
        ' before the placeholders are filled.
        Dim tsb As String() = inputString.Split(New String() {"\n"}, StringSplitOptions.None)
        For Each s As String In tsb
            sb.Append(s)
            sb.Append(vbCrLf)
        Next
        Return String.Format(sb.ToString, args)
    End Function

    ''' <summary>
    ''' Null or empty text gives 0; anything else goes to Double.Parse, which throws on non-numeric
    ''' text.
    ''' </summary>
    Public Function ConvertString(number As String) As Double
        If String.IsNullOrEmpty(number) Then Return 0
        Return Double.Parse(number)
    End Function

    Public Sub ActivateWaitCursor()
        If waitCursorStack = 0 Then
            originCursor = Mouse.OverrideCursor
            ' When a wait cursor is already the override, Arrow is saved instead, so the final
            ' restore does not leave the wait cursor showing.
            If Cursors.Wait.Equals(Mouse.OverrideCursor) Then originCursor = Cursors.Arrow
        End If
        waitCursorStack = waitCursorStack + 1
        Mouse.OverrideCursor = Cursors.Wait
        System.Windows.Forms.Application.UseWaitCursor = True
    End Sub

    Public Sub DeactivateWaitCursor()
        waitCursorStack = waitCursorStack - 1
        ' Clamped so that unmatched Deactivate calls cannot drive the depth negative and make a
        ' later Activate skip saving the cursor.
        If waitCursorStack < 0 Then waitCursorStack = 0
        If waitCursorStack = 0 Then
            Mouse.OverrideCursor = originCursor
            System.Windows.Forms.Application.UseWaitCursor = False
        End If
    End Sub

    Public Function CreateGridColumn(header As String, binding As String) As DataGridTextColumn
        Dim column As New DataGridTextColumn()
        column.Header = header
        Dim b As New System.Windows.Data.Binding(binding)
        column.Binding = b
        Return column
    End Function

    Public Function CreateDateGridColumn(header As String, binding As String) As DataGridTextColumn
        Dim column As New DataGridTextColumn()
        column.Header = header
        Dim b As New System.Windows.Data.Binding(binding)
        b.StringFormat = "dd.MM.yyyy"
        column.Binding = b
        Return column
    End Function

End Module
