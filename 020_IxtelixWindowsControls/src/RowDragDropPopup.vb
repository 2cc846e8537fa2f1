Public Class RowDragDropPopup
    Inherits System.Windows.Controls.Primitives.Popup
    ''' <summary>
    ''' Loads the XAML that creates tbPopup, whose text the grid sets.
    ''' </summary>
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub


End Class
