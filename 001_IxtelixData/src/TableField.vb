' Holds one named value together with its position among the fields written to the database;
' TableFields creates these, and its ToItemArray places each Value at its Index.
Imports System.Text
Friend Class TableField
    Private _index As Integer
    ''' <summary>
    ''' Der Index-Wert ist die Position des Feldes innerhalb der auf die Datenbank schreibenden daten/Felder.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)

            _index = value

        End Set
    End Property

    Private _name As String
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Private _value As Object
    Public Property Value() As Object
        Get
            Return _value
        End Get
        Set(ByVal value As Object)
            _value = value

        End Set
    End Property

    ''' <summary>
    ''' Leaves Index at 0, so a field built this way sits at position 0 until its Index is set.
    ''' </summary>
    Protected Friend Sub New(ByVal name As String, ByVal value As Object)

        _name = name
        Me.Value = value

    End Sub

    Protected Friend Sub New(ByVal index As Integer, ByVal name As String)
        _index = index
        _name = name
    End Sub

    Protected Friend Sub New(ByVal index As Integer, ByVal name As String, ByVal value As Object)
        _index = index
        _name = name
        Me.Value = value
    End Sub

    ''' <summary>
    ''' Represents the string representation of the current instance.
    ''' </summary>
    ''' <returns>A string representation of this instance.</returns>
    Public Overrides Function ToString() As String
        Dim strBld As New StringBuilder()

        strBld.Append(Name)

        ' The value is appended only when it is not Nothing and its text is not blank, and ': '
        ' only after a non-empty name, so name Id with value 5 gives 'Id: 5' and with value ''
        ' just 'Id'.
        If Not (Value Is Nothing) Then
            If Not String.IsNullOrWhiteSpace(Value.ToString) Then
                If strBld.Length > 0 Then _
                    strBld.Append(": ")
                strBld.Append(Value)
            End If
        End If

        Return strBld.ToString()

    End Function


End Class
