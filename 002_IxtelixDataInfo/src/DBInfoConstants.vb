''' <summary>
''' Informationen über die DB die mit e-KIT gearbeitet wird bestimmen.
''' </summary>
Public Module DBInfoConstants

  Public Const QuotedIdentiferPre As Char = "["c
  Public Const QuotedIdentiferSuf As Char = "]"c
  Private Const MSSqlDBSchema As String = "dbo"
  Private Const AnyDBSchema As String = "DBA"
  Public Const IndentationStr As String = vbTab
  Public Const DescriptionProp As String = "MS_Description"
  Public Const cDbNull As String = "NULL"

  ''' <summary>
  ''' Every value other than Anywhere gets the MS SQL schema.
  ''' </summary>
  Public Function DBSchema(dbAppType As DBAppType) As String
    If dbAppType = DBAppType.Anywhere Then
      Return AnyDBSchema
    Else
      Return MSSqlDBSchema
    End If
  End Function


  ''' <summary>
  ''' Gibt zum übergebenen String einen in eckigen Klammern (quotedindentifier) gequoteten zurück.
  ''' </summary>
  ''' <param name="value">Der String.</param>
  ''' <returns>Den in eckigen Klammern gequoteten String.</returns>
  Public Function GetQuotedString(value As String) As String

    ' Null or whitespace is returned unchanged, so Nothing stays Nothing.
    If String.IsNullOrWhiteSpace(value) Then
      Return value
    End If

    Dim sb As New Text.StringBuilder

    ' Each bracket is added only when it is missing. For example, "Name", "[Name" and "[Name]"
    ' all become "[Name]".
    If Not value.StartsWith(QuotedIdentiferPre) Then
      sb.Append(QuotedIdentiferPre)
    End If

    sb.Append(value)

    If Not value.EndsWith(QuotedIdentiferSuf) Then
      sb.Append(QuotedIdentiferSuf)
    End If

    Return sb.ToString

  End Function

End Module
