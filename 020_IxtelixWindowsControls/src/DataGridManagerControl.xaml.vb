Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.Core
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Windows.Tools.UIHelper
Imports System.Xml.Serialization


Partial Public Class DataGridManagerControl

    ''' <summary>
    ''' InitializeComponent builds the XAML tree, and the named elements such as cboViews and
    ''' dgColumns stay Nothing until it has run.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
