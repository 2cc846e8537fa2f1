Imports System.Windows.Media

''' <summary>
''' Hilfsfunktionen für WPF-Maße.
''' </summary>
Friend Module HelpFunc

    ''' <summary>
    ''' WPF sizes are device-independent pixels (1/96 inch); a point is 1/72 inch. The visual's
    ''' DPI scales pixels and inches alike, so it does not change the result: 16 px give 12 pt.
    ''' </summary>
    Public Function PixelToPoint(pixels As Double, visual As Visual) As Double
        Return pixels * 72.0 / 96.0
    End Function

End Module
