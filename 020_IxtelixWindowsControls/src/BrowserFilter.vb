''' <summary>
''' A saved browser filter: one row of the filter table that DBFilterMigHelper reads and writes.
''' An empty Key marks the placeholder at the top of the filter list; an empty Userlogin marks a
''' filter shared by all users.
''' </summary>
Public Class BrowserFilter

    Public Property Key As Guid
    Public Property FilterName As String
    ''' <summary>
    ''' Full type name of the items the filter was saved for.
    ''' </summary>
    Public Property BrowserObject As String
    Public Property SearchString As String
    ''' <summary>
    ''' Entries "Property=Value" (ranges as "Property(MIN)" / "Property(MAX)"), joined by "&lt;;&gt;".
    ''' </summary>
    Public Property FilterString As String
    Public Property IsDefault As Boolean
    Public Property Userlogin As String
    Public Property DateEdited As Date
    Public Property UserEdited As String

    ''' <summary>
    ''' The text in the filter list: the name, with "(alle Benutzer)" for a shared filter.
    ''' The placeholder shows nothing.
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            If Key = Guid.Empty Then Return ""
            If String.IsNullOrEmpty(Userlogin) Then Return FilterName & " (alle Benutzer)"
            Return FilterName
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function

End Class

''' <summary>
''' Layout of the BrowserControl's search buttons.
''' </summary>
Public Enum BrowserVisualState
    [Default]
    Small
End Enum
