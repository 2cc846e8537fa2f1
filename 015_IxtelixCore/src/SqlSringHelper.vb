Imports System.Globalization
Imports System.Text

''' <summary>
''' Hilfsfunktionen für SQL-Texte.
''' </summary>
Public Module SqlSringHelper

    ''' <summary>
    ''' Gibt einen Wert als SQL-Literal zurück (z.B. für eine WHERE-Bedingung):
    ''' Texte in Hochkommas (' verdoppelt), Datum als 'yyyy-MM-ddTHH:mm:ss.fff', Boolean als 1/0,
    ''' Zahlen im invarianten Format, Byte-Arrays als 0x..., Nothing/DBNull als NULL.
    ''' </summary>
    ''' <param name="value">Wert</param>
    ''' <param name="type">Datentyp der Spalte/Eigenschaft (Nothing: Typ des Werts)</param>
    Public Function SqlGetValueString(value As Object, type As Type) As String
        If value Is Nothing OrElse DBNull.Value.Equals(value) Then Return "NULL"
        If type Is Nothing Then type = value.GetType()
        If type.IsNullable Then type = Nullable.GetUnderlyingType(type)

        If type Is GetType(Byte()) Then
            Dim sb As New StringBuilder("0x")
            For Each b As Byte In DirectCast(value, Byte())
                sb.Append(b.ToString("X2"))
            Next
            Return sb.ToString()
        End If

        Select Case System.Type.GetTypeCode(type)
            Case TypeCode.Boolean
                Return If(CBool(value), "1", "0")
            Case TypeCode.DateTime
                Return "'" & CDate(value).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                If type.IsEnum Then value = Convert.ChangeType(value, [Enum].GetUnderlyingType(type))
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
            Case Else
                Return "'" & Convert.ToString(value, CultureInfo.InvariantCulture).Replace("'", "''") & "'"
        End Select
    End Function

End Module
