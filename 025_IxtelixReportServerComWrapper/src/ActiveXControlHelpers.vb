''' <summary>
''' Helpers of an ActiveX Windows Forms UserControl: OLE colours for COM hosts and the focus
''' handling between the control, its children and the container.
''' </summary>
Friend Module ActiveXControlHelpers

    Public Function GetOleColorFromColor(color As Color) As Integer
        Return ColorTranslator.ToOle(color)
    End Function

    Public Function GetColorFromOleColor(oleColor As Integer) As Color
        Return ColorTranslator.FromOle(oleColor)
    End Function

    ''' <summary>
    ''' Hooks handler to the LostFocus of a child and of every control inside it, so the
    ''' UserControl learns when focus leaves it from any of them.
    ''' </summary>
    Public Sub WireUpHandlers(ctl As Control, handler As EventHandler)
        If ctl Is Nothing Then Exit Sub

        AddHandler ctl.LostFocus, handler
        For Each child As Control In ctl.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

    ''' <summary>
    ''' When the UserControl itself loses focus to the container, the child that was active is
    ''' forgotten, so the next WM_SETFOCUS enters the control afresh.
    ''' </summary>
    Public Sub HandleFocus(ctl As UserControl)
        If ctl Is Nothing Then Exit Sub

        If Not ctl.ContainsFocus Then ctl.ActiveControl = Nothing
    End Sub

End Module
