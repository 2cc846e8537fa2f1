Imports Ixtelix.Data.Core

''' <summary>
''' Stellt die Befehle zur Konvertierung der DataTypen bereit.
''' </summary>
Public Module DataTypeConversion

  ''' <summary>
  ''' Filled lazily by MappingDbdfDataTypeToMsSqlType on first access. Read it through that
  ''' property, because this field stays Nothing until then.
  ''' </summary>
  Private _mappingDbdfDataTypeToMsSqlType As Dictionary(Of AtDataType, String)
  Private _mappingDbdfDataTypeToAnySqlType As Dictionary(Of AtDataType, String)

  ''' <summary>
  ''' Gibt den SQL-Datentype für den angegebenen DBDefinition DataType zurück.
  ''' </summary>
  ''' <param name="dataType">Der DBDefinition DataType.</param>
  ''' <param name="dbAppType">Der DBDefinition DBAppType.</param>
  ''' <returns>Der SQL-Datentype für den angegebenen DBDefinition DataType.</returns>
  Public Function GetSqlDataType(dataType As AtDataType, dbAppType As DBAppType) As String

    ' Returns the bare type name with no size. Any type missing from the map, such as None,
    ' gives "".
    If dbAppType = DBAppType.Anywhere Then
      If MappingDbdfDataTypeToAnySqlType.ContainsKey(dataType) Then
        Dim sb As New Text.StringBuilder
        sb.Append(MappingDbdfDataTypeToAnySqlType(dataType))
        Return sb.ToString()
      Else
        Return ""
      End If
    Else
      If MappingDbdfDataTypeToMsSqlType.ContainsKey(dataType) Then
        Dim sb As New Text.StringBuilder
        sb.Append(MappingDbdfDataTypeToMsSqlType(dataType))
        Return sb.ToString()
      Else
        Return ""
      End If
    End If

  End Function

  ''' <summary>
  ''' Gibt den SQL-Datentype für den angegebenen DBDefinition DataType zurück.
  ''' </summary>
  ''' <param name="dtInfo">Die DBDefinition AtDataTypeInfo.</param>
  ''' <param name="dbAppType">Der DBDefinition DBAppType.</param>
  ''' <returns>Der SQL-Datentype für den angegebenen DBDefinition DataType.</returns>
  Public Function GetSqlDataType(dtInfo As AtDataTypeInfo, dbAppType As DBAppType) As String

    If dbAppType = DBAppType.Anywhere Then
      If MappingDbdfDataTypeToAnySqlType.ContainsKey(dtInfo.DataType) Then
        Dim sb As New Text.StringBuilder

        ' The size suffix is added only for Size > 0. For example, Decimal with Size 10 and
        ' Scale 2 gives "decimal(10,2)" and VarChar with Size 50 gives "varchar(50)". Scale is
        ' written only for Decimal.
        If dtInfo.Size > 0 Then
          sb.Append(MappingDbdfDataTypeToAnySqlType(dtInfo.DataType))
          sb.Append("("c)
          sb.Append(dtInfo.Size)

          If dtInfo.DataType = AtDataType.Decimal Then
            sb.Append(",")
            sb.Append(dtInfo.Scale)
          End If

          sb.Append(")"c)
        ElseIf dtInfo.Size = -1 Then
          If dtInfo.DataType = AtDataType.VarChar Then
            sb.Append("long varchar")
          ElseIf dtInfo.DataType = AtDataType.Image Then
            sb.Append("image")
          End If
        Else
          sb.Append(MappingDbdfDataTypeToAnySqlType(dtInfo.DataType))
        End If

        Return sb.ToString()
      Else
        Return ""
      End If
    Else
      If MappingDbdfDataTypeToMsSqlType.ContainsKey(dtInfo.DataType) Then
        Dim sb As New Text.StringBuilder
        sb.Append(MappingDbdfDataTypeToMsSqlType(dtInfo.DataType))

        ' A Size of 0 or any negative value other than -1 gives the bare name with no
        ' parentheses.
        If dtInfo.Size > 0 Then
          sb.Append("("c)
          sb.Append(dtInfo.Size)

          If dtInfo.DataType = AtDataType.Decimal Then
            sb.Append(",")
            sb.Append(dtInfo.Scale)
          End If

          sb.Append(")"c)
        ElseIf dtInfo.Size = -1 Then
          ' "(max)" goes after whatever name was mapped. VarChar gives "varchar(max)" and Image
          ' gives "varbinary(max)".
          sb.Append("(max)")
        End If

        Return sb.ToString()
      Else
        Return ""
      End If
    End If

  End Function

  ''' <summary>
  ''' Konvertiert einen String der den SQL-Datentype angibt, in den entsprechenden DBDefinition-DataType.
  ''' </summary>
  ''' <param name="sqlDataType">Der SQL-Datentype.</param>
  ''' <param name="maxLength">Max. Länge. Wird benötigt bei Datentyp VarChar!</param>
  ''' <param name="dbAppType">Der DBDefinition DBAppType.</param>
  ''' <returns>Der entsprechende DBDefinition-DataType.</returns>
  Public Function ConvertSqlDataTypeToDataType(sqlDataType As String, maxLength As Integer, dbAppType As DBAppType) As AtDataType

    If String.IsNullOrWhiteSpace(sqlDataType) Then
      Return AtDataType.None
    End If

    'Typen aus tabtab ohne image oder varbinary
    Dim dataType As AtDataType = FindDataType(sqlDataType, dbAppType)

    ' FindDataType returns the enum default when no map value matches, so this fallback runs
    ' only for names that are not in the map. A name that matches none of these checks comes
    ' back unchanged, as that default.
    If dataType = AtDataType.None Then
      ' Comparisons here and in FindDataType ignore case ordinally. "IMAGE" and
      ' "Image" are treated the same.
      If String.Equals("image", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.Image
      ElseIf String.Equals("long binary", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.Image

      ElseIf String.Equals("timestamp", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.DateTime

      ElseIf String.Equals("double", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.Double
      ElseIf String.Equals("float", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.Double

      ElseIf String.Equals("integer", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.Int
      ElseIf String.Equals("bigint", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.Int

      ElseIf String.Equals("long varchar", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.VarChar
      ElseIf String.Equals("char", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.VarChar
      ElseIf String.Equals("nvarchar", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.VarChar

      ElseIf String.Equals("text", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.VarChar 'Hinweis: Wird ab MSSQL 2005 nicht mehr unterstützt (wird als Varchar(max) erstellt und zurückgegeben)

      ElseIf String.Equals("numeric", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.Decimal
      ElseIf String.Equals("money", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.Decimal
      ElseIf String.Equals("smallmoney", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.Decimal

      ElseIf dbAppType = DBAppType.Anywhere AndAlso String.Equals("uniqueidentifier", sqlDataType, StringComparison.OrdinalIgnoreCase) Then
        dataType = AtDataType.Guid
      End If
    End If

    ' This runs after the fallback, so Anywhere "float" also becomes Single when maxLength is 4.
    ' A column typed "real" already maps to Single through the map.
    If dataType = AtDataType.Double AndAlso dbAppType = DBAppType.Anywhere Then
      'Bei AnyDB wird der Size = 4 verwendet, was bedeutet dass der Datentype ein Real (Single) ist!
      If maxLength = 4 Then
        dataType = AtDataType.Single
      End If
    End If

    Return dataType

  End Function

  ''' <summary>
  ''' Gibt zum angegebenen True SQL-Datentyp den korrekten DBDefinition SQL-Datentyp als String zurück.
  ''' </summary>
  ''' <param name="sqlDataType">Der True SQL-Datentyp.</param>
  ''' <param name="maxLength">Max. Länge. Wird benötigt bei Datentyp VarChar!</param>
  ''' <param name="dbAppType">Der DBDefinition DBAppType.</param>
  ''' <returns>Den korrekten DBDefinition SQL-Datentyp als String.</returns>
  Public Function GetCorrectSqlDataType(sqlDataType As String, maxLength As Integer, dbAppType As DBAppType) As String

    ' Normalizes a raw type name by converting it to AtDataType and back. Size is lost along the
    ' way. For example, Anywhere "bigint" becomes "integer", MS "text" becomes "varchar", and
    ' unknown names become "".
    Dim dataType As AtDataType = ConvertSqlDataTypeToDataType(sqlDataType, maxLength, dbAppType)
    Return GetSqlDataType(dataType, dbAppType)

  End Function

  ''' <summary>
  ''' Gibt den DBDefinition DataType für den True SQL-Datentyp zurück.
  ''' </summary>
  ''' <param name="sqlDataType">Der True SQL-Datentyp.</param>
  ''' <param name="dbAppType">Der DBDefinition DBAppType.</param>
  ''' <returns>Den entsprechenden DBDefinition DataType.</returns>
  Public Function FindDataType(sqlDataType As String, dbAppType As DBAppType) As AtDataType

    If String.IsNullOrWhiteSpace(sqlDataType) Then
      Return AtDataType.None
    End If

    ' Reverse lookup over the map values. Int and AutoNumber share the same name ("int" or
    ' "integer"), so the type found for that name is only one of the two, and AutoNumber cannot
    ' be told apart from Int by name.
    If dbAppType = DBAppType.Anywhere Then
      Return MappingDbdfDataTypeToAnySqlType.Where(
        Function(itm) String.Equals(itm.Value, sqlDataType, StringComparison.OrdinalIgnoreCase)).Select(
          Function(itm) itm.Key).FirstOrDefault()
    Else
      Return MappingDbdfDataTypeToMsSqlType.Where(
        Function(itm) String.Equals(itm.Value, sqlDataType, StringComparison.OrdinalIgnoreCase)).Select(
          Function(itm) itm.Key).FirstOrDefault()
    End If

  End Function

  ''' <summary>
  ''' Gibt den korrekten .Net Type für den DBDefinition DataType zurück.
  ''' </summary>
  ''' <param name="atDataType">Der DBDefinition DataType.</param>
  ''' <returns>Den korrekten .Net Type als Type.</returns>
  Public Function GetDotNetType(atDataType As AtDataType) As Type

    ' Unmapped types, None included, fall back to Object and do not throw. GetDbType throws for
    ' the same input.
    Select Case atDataType
      Case AtDataType.Int, AtDataType.AutoNumber
        Return GetType(Integer)
      Case AtDataType.Boolean
        Return GetType(Boolean)
      Case AtDataType.DateTime, AtDataType.SmallDateTime
        Return GetType(DateTime)
      Case AtDataType.Decimal
        Return GetType(Decimal)
      Case AtDataType.Double
        Return GetType(Double)
      Case AtDataType.Guid
        Return GetType(Guid)
      Case AtDataType.Image
        Return GetType(Byte())
      Case AtDataType.Single
        Return GetType(Single)
      Case AtDataType.VarChar
        Return GetType(String)
      Case Else
        Return GetType(Object)
    End Select

  End Function

  ''' <summary>
  ''' Gibt den korrekten .Net DbType für den DBDefinition DataType zurück.
  ''' </summary>
  ''' <param name="atDataType">Der DBDefinition DataType.</param>
  ''' <returns>Den korrekten .Net DbType als System.Data.DbType.</returns>
  Public Function GetDbType(atDataType As AtDataType) As System.Data.DbType

    ' Types without a DbType throw InvalidOperationException. This includes None, which
    ' ConvertSqlDataTypeToDataType returns for empty or unknown names.
    Select Case atDataType
      Case AtDataType.Int, AtDataType.AutoNumber
        Return System.Data.DbType.Int32
      Case AtDataType.Boolean
        Return System.Data.DbType.Boolean
      Case AtDataType.DateTime, AtDataType.SmallDateTime
        Return System.Data.DbType.DateTime
      Case AtDataType.Decimal
        Return System.Data.DbType.Decimal
      Case AtDataType.Double
        Return System.Data.DbType.Double
      Case AtDataType.Guid
        Return System.Data.DbType.Guid
      Case AtDataType.Image
        Return System.Data.DbType.Binary
      Case AtDataType.Single
        Return System.Data.DbType.Single
      Case AtDataType.VarChar
        Return System.Data.DbType.String
      Case Else
        Throw New InvalidOperationException("AtType konnte nicht in DbType konvertiert werden.")
    End Select


  End Function

  ''' <summary>
  ''' Built once on first access. The values are also the names FindDataType matches against, so
  ''' changing a name changes both directions. Adding a key twice makes the first access throw.
  ''' </summary>
  Private ReadOnly Property MappingDbdfDataTypeToMsSqlType As Dictionary(Of AtDataType, String)
    Get
      If _mappingDbdfDataTypeToMsSqlType Is Nothing Then
        _mappingDbdfDataTypeToMsSqlType = New Dictionary(Of AtDataType, String)

        With _mappingDbdfDataTypeToMsSqlType

          .Add(AtDataType.Boolean, "bit")
          .Add(AtDataType.DateTime, "datetime")  'DatatypeInfoMSSqlStr.Datetime
          ' SmallDateTime maps to "date" for both database types. Reading "date" back therefore
          ' gives SmallDateTime.
          .Add(AtDataType.SmallDateTime, "date") 'DatatypeInfoMSSqlStr.Datetime

          .Add(AtDataType.Single, "real")
          .Add(AtDataType.Double, "float")

          .Add(AtDataType.Guid, "uniqueidentifier")
          .Add(AtDataType.Image, "varbinary")
          .Add(AtDataType.Int, "int")
          .Add(AtDataType.VarChar, "varchar")
          .Add(AtDataType.Decimal, "decimal")
          .Add(AtDataType.AutoNumber, "int")

        End With
      End If

      Return _mappingDbdfDataTypeToMsSqlType

    End Get
  End Property

  ''' <summary>
  ''' Keep the same keys as the MS SQL map. A key missing here makes the Anywhere path return ""
  ''' for that type.
  ''' </summary>
  Private ReadOnly Property MappingDbdfDataTypeToAnySqlType As Dictionary(Of AtDataType, String)
    Get
      If _mappingDbdfDataTypeToAnySqlType Is Nothing Then
        _mappingDbdfDataTypeToAnySqlType = New Dictionary(Of AtDataType, String)

        With _mappingDbdfDataTypeToAnySqlType

          .Add(AtDataType.Boolean, "bit")
          .Add(AtDataType.DateTime, "timestamp") 'DatatypeInfoAnyDBStr.Datetime
          .Add(AtDataType.SmallDateTime, "date") 'DatatypeInfoAnyDBStr.Datetime

          .Add(AtDataType.Single, "real")
          .Add(AtDataType.Double, "double")

          .Add(AtDataType.Guid, "uniqueidentifierstr")
          .Add(AtDataType.Image, "long binary")
          .Add(AtDataType.Int, "integer")
          .Add(AtDataType.VarChar, "varchar")
          .Add(AtDataType.Decimal, "decimal")
          .Add(AtDataType.AutoNumber, "integer")

        End With
      End If

      Return _mappingDbdfDataTypeToAnySqlType

    End Get
  End Property

End Module
