Public Enum NCounterOperation
    ''' <summary>
    ''' Values count up from 80: Plus is 81, Minus 82, Multiplikation 83 and Division 84.
    ''' </summary>
    Undefined = 80
    Plus
    Minus
    Multiplikation
    Division

    ''' <summary>
    ''' Names the web service connector uses.
    ''' </summary>
    Summation = Plus
    Subtraction = Minus
    Multiplication = Multiplikation
    None = Undefined
End Enum
