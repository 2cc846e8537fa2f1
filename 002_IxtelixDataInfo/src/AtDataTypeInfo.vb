''' <summary>
''' Informationen bezüglich eines Datentypes, inklusive Scale und Precision.
''' </summary>
Public Structure AtDataTypeInfo

  ''' <summary>
  ''' The default value has Size 0 and Scale 0. GetSqlDataType treats that as the bare type name.
  ''' </summary>
  Public Sub New(dataType As AtDataType, size As Integer, scale As Integer)
    Me.DataType = dataType
    Me.Size = size
    Me.Scale = scale
  End Sub

  Private _DataType As AtDataType
  ''' <summary>
  ''' Gibt den DataType zurück oder legt diesen fest.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property DataType As AtDataType
    Get
      Return _DataType
    End Get
    Set(value As AtDataType)
      _DataType = value
    End Set
  End Property

  Private _Size As Integer

  ''' <summary>
  ''' Gibt die Size zurück oder legt diese fest.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property Size As Integer
    Get
      Return _Size
    End Get
    Set(value As Integer)
      _Size = value
    End Set
  End Property

  Private _Scale As Integer

  ''' <summary>
  ''' Gibt die Scale zurück oder legt diese fest.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property Scale As Integer
    Get
      Return _Scale
    End Get
    Set(value As Integer)
      _Scale = value
    End Set
  End Property

  ''' <summary>
  ''' Gibt den Datentype mit Size und Scale als String zurück.
  ''' Example: DataType + "(" + Size.ToString() + "," + Scale.ToString() + ")"
  ''' Prints: decimal(10,5) 
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function ToString() As String

    ' Uses the enum names, not SQL names. For example, VarChar with Size 50 gives "VarChar(50)",
    ' and Decimal with Size 10 and Scale 5 gives "Decimal(10,5)".
    Select Case DataType
      Case AtDataType.VarChar
        If Size = -1 Then
          Return DataType.ToString() + "(" + "max" + ")"
        Else
          Return DataType.ToString() + "(" + Size.ToString() + ")"
        End If
      Case AtDataType.Decimal
        If Size = -1 Then
          ' Size -1 is shown as 38 digits of precision for Decimal. For example, Scale 2 gives
          ' "Decimal(38,2)".
          Return DataType.ToString() + "(" + (38).ToString() + "," + Scale.ToString() + ")"
        Else
          Return DataType.ToString() + "(" + Size.ToString() + "," + Scale.ToString() + ")"
        End If
      Case AtDataType.None
        Return ""
      ' Size and Scale are ignored for every other type.
      Case Else
        Return DataType.ToString()
    End Select

  End Function

End Structure
