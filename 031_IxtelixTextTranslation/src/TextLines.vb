' Collects TextLine rows through CustomBindingList, adding no members of its own.
Imports Ixtelix.Core

Public Class TextLines
 Inherits CustomBindingList(Of TextLine)
End Class
