''' <summary>
''' An address of the client. As with the other records, every property reads and writes the shared
''' addresses object, so it shows the record that object holds at the time of the call.
''' </summary>
Public Class Address
  Private _fibuAddresses As Object
  Private _manager As Manager

  Friend Sub New(fibuAddresses As Object, manager As Manager)
    Me._fibuAddresses = fibuAddresses
    Me._manager = manager
  End Sub

  Public Property AdrId() As String
    Get
      Return _fibuAddresses.AdrId
    End Get
    Set(ByVal Value As String)
      _fibuAddresses.AdrId = Value
    End Set
  End Property

  Public Property Name() As String
    Get
      Return _fibuAddresses.Name
    End Get
    Set(ByVal Value As String)
      _fibuAddresses.Name = Value
    End Set
  End Property

  Public Property Vorname() As String
    Get
      Return _fibuAddresses.Vorname
    End Get
    Set(ByVal Value As String)
      _fibuAddresses.Vorname = Value
    End Set
  End Property

  Public Property Strasse() As String
    Get
      Return _fibuAddresses.Strasse
    End Get
    Set(ByVal Value As String)
      _fibuAddresses.Strasse = Value
    End Set
  End Property

  Public Property PLZ() As String
    Get
      Return _fibuAddresses.PLZ
    End Get
    Set(ByVal Value As String)
      _fibuAddresses.PLZ = Value
    End Set
  End Property

  Public Property Ort() As String
    Get
      Return _fibuAddresses.Ort
    End Get
    Set(ByVal Value As String)
      _fibuAddresses.Ort = Value
    End Set
  End Property

  Public Overrides Function ToString() As String
    Return Me.AdrId & " " & Me.Name & " " & Me.PLZ & " " & Me.Ort
  End Function
End Class
