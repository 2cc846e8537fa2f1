' Parses and formats a data type id with a maximum length, stored as text in the form
' "type,length". The string constructor and ToString round-trip that form. GetCharacterMax renders
' the length for a type declaration. A missing length becomes -1, and a Variant type always forces
' -1.
Imports Ixtelix.Data.Info

''' <summary>
''' DataType and Length
''' </summary>
Friend Class DataTypeString

  Public Sub New(ByVal strValue As String)
    ' Null or blank input leaves IdDataType at its default enum value and CharacterMax at 0.
    If Not String.IsNullOrWhiteSpace(strValue) Then
      If strValue.Contains(",") Then
        Dim strArray As String() = strValue.Split(","c)
        ' For example, "7,50" gives type id 7 and CharacterMax 50, while "7" alone takes the outer
        ' Else and gives -1.
        If strArray.Length > 1 Then
          _IdDataType = CType(CInt(strArray(0)), AtDataType)

          _CharacterMax = CInt(strArray(1))
        Else
          _IdDataType = CType(CInt(strArray(0)), AtDataType)

          _CharacterMax = -1
        End If
      Else
        _IdDataType = CType(CInt(strValue), AtDataType)

        _CharacterMax = -1
      End If

      If IdDataType = AtDataType.Variant Then
        _CharacterMax = -1
      End If
    End If
  End Sub

  Public Sub New(atDataType As AtDataType, length As Integer)
    _IdDataType = atDataType

    _CharacterMax = length

    If IdDataType = AtDataType.Variant Then
      _CharacterMax = -1
    End If
  End Sub

  ''' <summary>
  ''' DataType
  ''' </summary>
  Public ReadOnly Property IdDataType As AtDataType

  ''' <summary>
  ''' Maximum character or length
  ''' </summary>
  Public ReadOnly Property CharacterMax As Integer

  Public Overrides Function ToString() As String
    Return $"{CInt(IdDataType)},{Me.CharacterMax}"
  End Function

  Public Function GetCharacterMax() As String
    ' A length of -1 renders as "max" and a length of 0 as an empty string; for example, "7,-1"
    ' returns "max".
    If CharacterMax = -1 Then
      Return "max"
    ElseIf CharacterMax = 0 Then
      Return String.Empty
    End If

    Return CharacterMax.ToString()

  End Function

End Class
