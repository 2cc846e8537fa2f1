Imports System.Data.Odbc
Imports System.Text
Imports Ixtelix.Data.Info

''' <summary>
''' Read data from the tables.
''' </summary>
Friend Module ReadData

    ''' <summary>
    ''' Convert VB data type to Odbc data type.
    ''' </summary>
    ''' <returns>integer</returns>
    Public Function GetOdbcType(indexing As String, silent As Boolean, dbAppType As DBAppType) As OdbcType
        Dim dts As New DataTypeString(indexing)
        ' For PervasiveSql, UUID values are bound as strings and date-only values as date-time.
        If dbAppType = DBAppType.PervasiveSql Then
            If dts.IdDataType = AtDataType.DbUUid OrElse dts.IdDataType = AtDataType.DbDateOnly Then
                If dts.IdDataType = AtDataType.DbUUid Then
                    Return Utils.ConvertIdToOdbcType(AtDataType.DbString, silent, dbAppType)
                End If
                If dts.IdDataType = AtDataType.DbDateOnly Then
                    Return Utils.ConvertIdToOdbcType(AtDataType.DbDateTime, silent, dbAppType)
                End If
            End If
        End If

        Return Utils.ConvertIdToOdbcType(dts.IdDataType, silent, dbAppType)
    End Function

    ''' <summary>
    ''' Returns true if the data type Odb is binary.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function IsBinary(dbcType As OdbcType) As Boolean
        Return dbcType.Equals(OdbcType.Binary) Or _
           dbcType.Equals(OdbcType.VarBinary) Or _
           dbcType.Equals(OdbcType.Image)
    End Function

    ''' <summary>
    ''' Returns true if the datatype is bynary.
    ''' </summary>
    Public Function IsBinary(dbcType As String) As Boolean
        ' Ignores case and also accepts "long binary", which the OdbcType overload has no
        ' counterpart for.
        Return dbcType.Equals("binary", StringComparison.CurrentCultureIgnoreCase) Or _
            dbcType.Equals("varbinary", StringComparison.CurrentCultureIgnoreCase) Or _
            dbcType.Equals("image", StringComparison.CurrentCultureIgnoreCase) Or _
            dbcType.Equals("long binary", StringComparison.CurrentCultureIgnoreCase)
    End Function

#Region "SQL statements"

    ''' <summary>
    ''' Create statement for only insert a record if it does not exist.
    ''' </summary>
    Public Function InsertIfNotExistStructureSql(impData As ImportData) As String

        If impData Is Nothing Then Throw New ArgumentNullException("impData")

        Dim result As New StringBuilder
        ' An existing matching row is left untouched and only prints YES. Otherwise the insert
        ' runs.
        result.Append("IF EXISTS(SELECT * FROM ")
        result.Append(DBInfoConstants.GetQuotedString(impData.TableName))
        result.Append(" WHERE ")
        result.Append(impData.CreateIfExistsWhere)
        result.Append(")")

        result.Append(" BEGIN PRINT('YES') END ELSE BEGIN ")
        result.Append(impData.CreateInsertStmt)
        result.Append(" END")

        Return result.ToString

    End Function

    ''' <summary>
    ''' Create statement for only insert a record if it does not exist. Returns with or without PK.
    ''' </summary>
    Public Function IfNotExistWithPkStructureSql(impData As ImportData) As String

        If impData Is Nothing Then Throw New ArgumentNullException("impData")

        Dim result As New StringBuilder
        result.Append("IF EXISTS(SELECT * FROM ")
        result.Append(DBInfoConstants.GetQuotedString(impData.TableName))
        result.Append(" WHERE ")
        result.Append(impData.CreateIfExistsWhere)
        result.Append(")")

        ' Returns a single row holding YES or NO, so the caller can read whether the record
        ' exists.
        result.Append(" BEGIN SELECT ('YES') END ELSE BEGIN SELECT ('NO') END")

        Return result.ToString

    End Function

    ''' <summary>
    ''' Create statement for only update or insert if not exists a record.
    ''' </summary>
    Public Function UpdateStructureSql(impData As ImportData) As String

        If impData Is Nothing Then Throw New ArgumentNullException("impData")

        Dim result As New StringBuilder
        ' Updates the matching row if one exists. Otherwise the record is inserted.
        result.Append("IF EXISTS(SELECT * FROM ")
        result.Append(DBInfoConstants.GetQuotedString(impData.TableName))
        result.Append(" WHERE ")
        result.Append(impData.CreateIfExistsWhere)
        result.Append(")")

        result.Append(" BEGIN ")
        result.Append(impData.CreateUpdateStmt)

        result.Append("END ELSE BEGIN ")
        result.Append(impData.CreateInsertStmt)
        result.Append(" END")

        Return result.ToString

    End Function

#End Region

End Module
