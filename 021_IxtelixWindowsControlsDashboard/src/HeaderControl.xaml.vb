Imports System.Windows.Controls

Partial Friend Class HeaderControl
    Inherits UserControl


End Class
