' Builds the type line of the migration format for one table: "X|" followed by one entry per
' column, each ending in a pipe. Character and binary types are written as the DataTypeString
' text, which carries the maximum length. All other types are written as the numeric AtDataType
' id. A column whose type maps to Undefined stops the whole line with an exception.
Imports System.Collections.ObjectModel
Imports Ixtelix.Data.Info

''' <summary>
''' Read the name of the tables and the column name and the type.
''' </summary>
Friend Class ReadDataTypeOfTableStrategy
    Implements IStrategy

    Public Function ConvertToMigrationFormat(tableName As String) As String Implements IStrategy.ConvertToMigrationFormat
        Dim result As String = "X" & "|"
        Dim dbInfo As DatabaseInfo = SingletonPattern.GetInstance().DBInfo
        Dim shemaColumns As ReadOnlyCollection(Of ShemaColumn) = dbInfo.GetColumns(tableName)
        For Each c As ShemaColumn In shemaColumns
            Dim auxDataType As String = c.DataType
            Dim dts As New DataTypeString(GetDataTypeToId(auxDataType, c.MaxLength, dbInfo.DBAppType), c.MaxLength)
            If dts.IdDataType = AtDataType.Undefined Then
                Throw New InvalidOperationException($"Aus dem auxDataType ""{auxDataType}"" konnte kein Datatyp ermittelt werden. ")
            End If
            If IsCharacterString(auxDataType) Then
                result &= dts.ToString() + "|"
            Else
                result &= CInt(dts.IdDataType) & "|"
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Matches exactly and case-sensitively, so "VARCHAR" counts as a non-character type and is
    ''' written as a numeric id.
    ''' </summary>
    Public Shared Function IsCharacterString(dataType As String) As Boolean
        Return dataType.Equals("varchar") Or dataType.Equals("char") Or dataType.Equals("text") Or dataType.Equals("nchar") Or _
            dataType.Equals("nvarchar") Or dataType.Equals("ntext") Or _
            dataType.Equals("binary") Or dataType.Equals("varbinary") Or dataType.Equals("long binary") Or _
            dataType.Equals("long varchar") Or dataType.Equals("image")
    End Function

End Class
