''' <summary>
''' Partner des Produktvertreibers (AST) 
''' </summary>
''' <remarks></remarks>
<System.Flags()>
Public Enum ProductPartner
    ''' <summary>
    ''' Flags enum where Ixtelix is 0, the empty combination. HasFlag(Ixtelix) is therefore
    ''' always true.
    ''' </summary>
    Ixtelix = 0
    Sage = 1
    Topal = 2
    Mirus = 4
End Enum
