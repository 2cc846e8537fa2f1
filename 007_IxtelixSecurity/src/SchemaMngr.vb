''' <summary>
''' Builds an empty DataTable whose columns come from an XML schema string stored under schemaName
''' in the TableSchemas resources, looked up with the invariant culture. The string is encoded as
''' UTF-8 into a memory stream, which is rewound to the start and passed to ReadXmlSchema. A missing
''' or empty resource raises InvalidOperationException. A schema that defines no primary key raises
''' InvalidOperationException too, so every returned table has at least one key column.
''' </summary>
Module SchemaMngr

  Private resMngr As New Resources.ResourceManager("Ixtelix.Security.TableSchemas", GetType(SchemaMngr).Assembly)
  Public Function GetTableSchema(schemaName As String) As DataTable

    Dim result As DataTable

    Using table As New DataTable(schemaName)

      table.Locale = Globalization.CultureInfo.InvariantCulture

      Using stream As New IO.MemoryStream

        Dim resString = resMngr.GetString(schemaName, Globalization.CultureInfo.InvariantCulture)
        If resString Is Nothing OrElse String.IsNullOrEmpty(resString) Then
          Throw New InvalidOperationException("Schema für die Tabelle wurde nicht gefunden!")
        End If

        Dim enc = System.Text.Encoding.UTF8
        stream.Write(enc.GetBytes(resString), 0, enc.GetBytes(resString).Length)
        stream.Seek(0, IO.SeekOrigin.Begin)

        table.ReadXmlSchema(stream)
        result = table
      End Using
    End Using

    If Not (result.PrimaryKey.Length > 0) Then
      Throw New InvalidOperationException(String.Format("Bei der Tabelle ""{0}"" wurde kein Primärschlüssel gefunden! Bitte überprüfen Sie das XML-Schema.", schemaName))
    End If

    Return result
  End Function
End Module
