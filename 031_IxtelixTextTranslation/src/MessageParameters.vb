''' <summary>
''' Holds the inputs and the answer of one message dialog. Number selects the text line, and Wert1
''' to Wert5 are the values put in for placeholders 1 to 5; Message never reads Name. Message writes
''' RAReturn when it closes: "1" to "5" for the clicked button, "0" when its timer closes it.
''' Because Message keeps a reference to this object, the caller reads RAReturn from the same
''' instance it assigned to Parameters.
''' </summary>
Public Class MessageParameters

    Private _number As Integer
    Private _name As String
    Private _wert1 As String
    Private _wert2 As String
    Private _wert3 As String
    Private _wert4 As String
    Private _wert5 As String
    Private _raReturn As String

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property
    Public Property Number() As Integer
        Get
            Return _number
        End Get
        Set(ByVal value As Integer)
            _number = value
        End Set
    End Property
    Public Property Wert1() As String
        Get
            Return _wert1
        End Get
        Set(ByVal value As String)
            _wert1 = value
        End Set
    End Property
    Public Property Wert2() As String
        Get
            Return _wert2
        End Get
        Set(ByVal value As String)
            _wert2 = value
        End Set
    End Property
    Public Property Wert3() As String
        Get
            Return _wert3
        End Get
        Set(ByVal value As String)
            _wert3 = value
        End Set
    End Property
    Public Property Wert4() As String
        Get
            Return _wert4
        End Get
        Set(ByVal value As String)
            _wert4 = value
        End Set
    End Property
    Public Property Wert5() As String
        Get
            Return _wert5
        End Get
        Set(ByVal value As String)
            _wert5 = value
        End Set
    End Property
    Public Property RAReturn() As String
        Get
            Return _raReturn
        End Get
        Set(ByVal value As String)
            _raReturn = value
        End Set
    End Property

End Class
