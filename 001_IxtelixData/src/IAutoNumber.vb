''' <summary>
''' Liefert fortlaufende Nummern.
''' </summary>
Friend Interface IAutoNumber

    ''' <summary>
    ''' Each call returns the next number in the sequence.
    ''' </summary>
    Function GetNextId() As Integer

End Interface
