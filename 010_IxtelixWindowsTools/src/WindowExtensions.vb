' Checks whether a WPF window, with a given width and height, lies entirely inside the working
' area of the screen that holds it, and can optionally move it back inside. The screen comes from
' Windows Forms, looked up by the window's handle. The result is True only when all four edges are
' inside; otherwise it is False, whether or not the window was moved.
Imports System.Windows.Interop
Imports System.Windows.Forms

Public Module WindowExtensions

  ''' <summary>
  ''' Prüft ob Fenster und Fenstergröße in aktellen Windows Screen liegen
  ''' </summary>
  ''' <param name="Window"></param>
  ''' <param name="WindowSizeX"></param>
  ''' <param name="WindowSizeY"></param>
  ''' <param name="AutoAdjustWindow"></param>
  <System.Runtime.CompilerServices.Extension()>
  Public Function IsWindowOnAnyScreen(ByVal Window As System.Windows.Window, ByVal WindowSizeX As Short, ByVal WindowSizeY As Short, ByVal AutoAdjustWindow As Boolean) As Boolean

    ' The size is taken from the arguments rather than from the window, so callers can test a size
    ' the window does not have yet.
    Dim objScreen As Screen = Screen.FromHandle(New WindowInteropHelper(Window).Handle)
    Dim OnLeftCheck = False
    Dim OnTopCheck = False
    Dim OnBottomCheck = False
    Dim OnRightCheck = False

    If Window.Left >= objScreen.WorkingArea.Left Then OnLeftCheck = True
    If Window.Top >= objScreen.WorkingArea.Top Then OnTopCheck = True
    If Window.Top + WindowSizeY <= objScreen.WorkingArea.Bottom Then OnBottomCheck = True
    If Window.Left + WindowSizeX <= objScreen.WorkingArea.Right Then OnRightCheck = True

    ' All four edge checks must pass for the window to count as on-screen.
    If OnLeftCheck AndAlso OnTopCheck <> False AndAlso OnBottomCheck <> False AndAlso OnRightCheck <> False Then Return True
    ' Window is out of the Screen so Prozess is needed

    If AutoAdjustWindow Then
      If Not OnLeftCheck Then
        ' Simplifies to Left = WorkingArea.Left; e.g. Left -30 with an area left edge of 0 gives
        ' -30 - (-30 - 0) = 0.
        Window.Left = Window.Left - (Window.Left - objScreen.WorkingArea.Left)
      End If
      If Not OnTopCheck Then
        Window.Top = Window.Top - (Window.Top - objScreen.WorkingArea.Top)
      End If
      If Not OnBottomCheck Then
        ' Moves the window up so its bottom edge meets the area's bottom; e.g. Top 700 with height
        ' 400 and bottom 1040 gives 700 - (1100 - 1040) = 640. This runs after the top fix, so a
        ' window taller than the area ends up aligned to the bottom.
        Window.Top = Window.Top - (Window.Top + WindowSizeY - objScreen.WorkingArea.Bottom)
      End If
      If Not OnRightCheck Then
        ' Runs after the left fix, so a window wider than the area ends up aligned to the right
        ' edge.
        Window.Left = Window.Left - (Window.Left + WindowSizeX - objScreen.WorkingArea.Right)
      End If
    End If
    ' Still returns False after an adjustment, which tells the caller that the original position
    ' was off-screen.
    Return False
  End Function
End Module
