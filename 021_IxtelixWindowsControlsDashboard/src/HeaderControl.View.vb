Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Core

''' <summary>
''' Represents the control used to render headers
''' </summary>
Partial Friend Class HeaderControl
    Inherits UserControl

    Private Shared _DefaultFontInfo As FontInfo = New FontInfo(New Media.FontFamily("Segoe UI"), 10)

    ''' <summary>
    ''' Initialize the <see cref="HeaderControl"/>
    ''' </summary>
    Shared Sub New()
    End Sub

    ''' <summary>
    ''' UserControl constructor
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' InitializeComponent has to run first because it assigns HeaderGrid. Property
        ' defaults raise no change callbacks, so the first headers are built here.
        GenerateHeaders()
    End Sub

End Class
