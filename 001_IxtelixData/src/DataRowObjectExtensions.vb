' Extension methods for IDataRowObject, DataRowObject, IDataTableObject, DataRow and DataColumn.
' They decide whether a row still holds only default values, prune such rows from a table object,
' read primary-key and unique-index values, and build SQL-style WHERE text from those values. Key
' properties are found by reflecting over the row's runtime type with TypeDescriptor and keeping
' those whose entity metadata marks them as primary key or unique; the value readers accept a
' precomputed array so that scan can be skipped. The emptiness check uses IsPrimaryKey so key
' columns are never compared against defaults, and RemoveEmptyRows builds on HasEmptyRows and
' IsEmptyRow. The WHERE builders read PkProperties, UixProperties and SourceColumnInfo from the
' row object, and CreateWhereStatementForExport joins their two results.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Globalization
Imports System.Text
Imports Ixtelix.Core
Imports Ixtelix.Core.Logging
Imports Ixtelix.Data.Core
Imports Entity.DBShema
Imports System.Data

Public Module DataRowObjectExtensions

    ''' <summary>
    ''' Check if record has empty DataRow. If dataRow is pristine (e.g. is empty) dataRow default Values can be rezetted (PKey fields can not be rezseted.)
    ''' </summary>
    ''' <param name="dataRowObj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function IsEmptyRow(dataRowObj As IDataRowObject) As Boolean
        ' Only DataRowObject instances can be inspected; any other implementation becomes Nothing
        ' after TryCast, and the private overload then throws ArgumentNullException.
        If dataRowObj Is Nothing Then Throw New ArgumentNullException(NameOf(dataRowObj))

        Return IsEmptyRow(TryCast(dataRowObj, DataRowObject))
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function IsEmptyRow(dataRowObj As DataRowObject) As Boolean

        If dataRowObj Is Nothing Then Throw New ArgumentNullException(NameOf(dataRowObj))

        Dim result = True
        ' A row object with no backing DataRow, or whose row is detached or deleted, is reported
        ' as empty.
        If dataRowObj.DataRow Is Nothing Then Return result

        If dataRowObj.DataRow.RowState = DataRowState.Detached Then Return result
        If dataRowObj.DataRow.RowState = DataRowState.Deleted Then Return result

        ' Walks every column of the row's table; the enumerator is disposed in Finally only when
        ' it implements IDisposable.
        Dim enColumns = dataRowObj.DataRow.Table.Columns.GetEnumerator
        Try
            Do While enColumns.MoveNext
                Dim dataColumn = DirectCast(enColumns.Current, DataColumn)
                ' Key columns are skipped, so a row with only its key filled in still counts as
                ' empty.
                If Not IsPrimaryKey(dataColumn) Then
                    Dim defaultValue = dataColumn.DefaultValue
                    Dim val = dataRowObj.DataRow(dataColumn)
                    ' When a column has no usable default, it is empty only while it holds Nothing
                    ' or DBNull.
                    If defaultValue Is Nothing OrElse DBNull.Value.Equals(defaultValue) Then
                        ' A Guid column also counts as empty when it holds Guid.Empty or a value
                        ' whose text is blank, such as DBNull.
                        If dataColumn.DataType Is GetType(Guid) Then
                            If val.ToString = "" Then Continue Do
                            If val.ToString = Guid.Empty.ToString Then Continue Do
                            Return False
                        End If

                        If val IsNot Nothing AndAlso Not DBNull.Value.Equals(val) Then Return False
                        Continue Do
                    End If
                    ' When a default is set, any value that differs under Object.Equals makes the
                    ' row non-empty; for example, with default 0 a value of 0 passes and a value
                    ' of 1 returns False.
                    If Not Object.Equals(defaultValue, val) Then Return False
                End If
            Loop
        Finally
            If TypeOf enColumns Is IDisposable Then
                TryCast(enColumns, IDisposable).Dispose()
            End If
        End Try

        ' This is reached only when every non-key column matched, since result is never changed
        ' from True.
        Return result
    End Function

    ''' <summary>
    ''' Check if DataTable has empty DataRow). If empty rows exists can be removed with RemoveEmptyRows
    ''' </summary>
    ''' <param name="dtObj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function HasEmptyRows(dtObj As IDataTableObject) As Boolean
        If dtObj Is Nothing Then Throw New ArgumentNullException(NameOf(dtObj))

        For i As Integer = 0 To dtObj.Count - 1
            Dim dataRowObj As IDataRowObject = dtObj(i)
            ' Nothing entries in the table object are skipped rather than treated as empty.
            If dataRowObj Is Nothing Then Continue For
            ' Stops at the first empty row found.
            If dataRowObj.IsEmptyRow Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Remove all empty DataRows
    ''' </summary>
    ''' <param name="dtObj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function RemoveEmptyRows(dtObj As IDataTableObject) As Boolean
        If dtObj Is Nothing Then
            Throw New ArgumentNullException(NameOf(dtObj))
        End If

        ' Quick exit: when there are no empty rows, nothing is removed and the call reports
        ' success.
        If Not dtObj.HasEmptyRows Then Return True

        ' Iterating from the last index down keeps the indices of rows not yet visited stable
        ' while rows are removed.
        For i As Integer = dtObj.Count - 1 To 0 Step -1
            Dim dataRowObj = dtObj(i)
            If dataRowObj Is Nothing Then Continue For

            Dim result As Boolean
            If dataRowObj.IsEmptyRow Then
                result = dtObj.Remove(dataRowObj)
                ' The first failed Remove stops the loop and returns False; rows removed before it
                ' stay removed.
                If Not result Then Return False
            End If
        Next

        Return True
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function RemoveMe(dataRowObj As IDataRowObject) As Boolean
        If dataRowObj Is Nothing Then
            Throw New ArgumentNullException(NameOf(dataRowObj))
        End If

        ' Returns False, without throwing, when the row is not a DataRowObject or belongs to no
        ' collection; otherwise it returns the result of the owning collection's Remove.
        Dim dataRowObjImpl = TryCast(dataRowObj, DataRowObject)
        If dataRowObjImpl Is Nothing Then Return False

        If dataRowObjImpl.MyCollection Is Nothing Then Return False

        Return dataRowObjImpl.MyCollection.Remove(dataRowObj)
    End Function

    ''' <summary>
    ''' If DataColumn is PrimaryKey return true.
    ''' </summary>
    ''' <param name="dataColumn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Friend Function IsPrimaryKey([dataColumn] As System.Data.DataColumn) As Boolean
        If dataColumn Is Nothing Then Throw New ArgumentNullException(NameOf(dataColumn))
        ' A column that is not attached to any table is never treated as a key.
        If dataColumn.Table Is Nothing Then Return False

        Return dataColumn.Table.IsPrimaryKeyColumn(dataColumn.ColumnName)
    End Function

    ''' <summary>
    ''' Return all PKEY values from DataRowObject.
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <param name="pkProperties">Set pKProperties if performance improvement needed.</param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetPkValues(dataRow As IDataRowObject, Optional pkProperties As System.ComponentModel.PropertyDescriptor() = Nothing) As Dictionary(Of System.ComponentModel.PropertyDescriptor, Object)
        If dataRow Is Nothing Then
            Throw New ArgumentNullException(NameOf(dataRow))
        End If

        ' Without a caller-supplied array, the key properties are found by reflection on every
        ' call; passing an array kept from GetPkProperties avoids that.
        If pkProperties Is Nothing Then pkProperties = GetPkProperties(dataRow)

        Dim result As New Dictionary(Of System.ComponentModel.PropertyDescriptor, Object)

        If pkProperties Is Nothing OrElse pkProperties.Length = 0 Then Return result

        For Each pkKey In pkProperties
            ' A descriptor listed twice is read only once, and the first entry wins.
            If Not result.ContainsKey(pkKey) Then
                result.Add(pkKey, pkKey.GetValue(dataRow))
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Return all PKEY values from DataRowObject.
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <param name="pkProperties">Set pKProperties if performance improvement needed.</param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetPkValuesWithFldName(dataRow As IDataRowObject, Optional pkProperties As System.ComponentModel.PropertyDescriptor() = Nothing) As Dictionary(Of String, Object)
        If dataRow Is Nothing Then
            Throw New ArgumentNullException(NameOf(dataRow))
        End If

        If pkProperties Is Nothing Then pkProperties = GetPkProperties(dataRow)

        Dim result As New Dictionary(Of String, Object)

        If pkProperties Is Nothing OrElse pkProperties.Length = 0 Then Return result

        For Each pkKey In pkProperties
            ' Keys are the names from GetFieldName, so when two properties resolve to the same
            ' field name only the first value is kept.
            Dim fldName = pkKey.GetFieldName
            If Not result.ContainsKey(fldName) Then
                result.Add(fldName, pkKey.GetValue(dataRow))
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Return all Primary Key values of DataRow.
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Friend Function GetPkValuesOnly(dataRow As IDataRowObject) As Object()
        If dataRow Is Nothing Then
            Throw New ArgumentNullException(NameOf(dataRow))
        End If

        Dim result As New List(Of Object)

        ' Values come out in the enumeration order of the dictionary built by GetPkValues, without
        ' their property descriptors.
        Dim dataRowPkeys = dataRow.GetPkValues
        If dataRowPkeys Is Nothing OrElse dataRowPkeys.Count = 0 Then Return result.ToArray

        For Each kvP In dataRowPkeys
            result.Add(kvP.Value)
        Next

        Return result.ToArray
    End Function

    ''' <summary>
    ''' Return all Primary Key values of DataRow.
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Friend Function GetPkValuesOnly(dataRow As DataRow) As Object()
        If dataRow Is Nothing Then
            Throw New ArgumentNullException(NameOf(dataRow))
        End If

        Dim result As New List(Of Object)

        ' A row without a table, or a detached row, yields an empty array; otherwise values follow
        ' the order of Table.PrimaryKey, so a key of (OrderId, LineNo) gives {OrderId value,
        ' LineNo value}.
        If dataRow.Table Is Nothing Then Return result.ToArray

        If dataRow.RowState = DataRowState.Detached Then Return result.ToArray

        For Each pkey As DataColumn In dataRow.Table.PrimaryKey
            result.Add(dataRow(pkey))
        Next

        Return result.ToArray

    End Function

    ''' <summary>
    ''' Return PKEY fields from DataRowObject.
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Friend Function GetPkProperties(dataRow As IDataRowObject) As System.ComponentModel.PropertyDescriptor()
        If dataRow Is Nothing Then
            Throw New ArgumentNullException(NameOf(dataRow))
        End If

        Dim result As New List(Of System.ComponentModel.PropertyDescriptor)
        ' TypeDescriptor reflects on the runtime type of the row, so properties declared on
        ' derived entity types are included.
        Dim tpProperties As System.ComponentModel.PropertyDescriptorCollection = System.ComponentModel.TypeDescriptor.GetProperties(dataRow.GetType)

        For Each tpProperty As System.ComponentModel.PropertyDescriptor In tpProperties
            Dim metaDta = tpProperty.GetEntityMemberMetadataAttribute
            ' Properties without entity member metadata are ignored.
            If metaDta Is Nothing Then Continue For

            If metaDta.IsPrimaryKey Then result.Add(tpProperty)
        Next

        Return result.ToArray

    End Function

    ''' <summary>
    ''' Return all Unique Index values from DataRowObject.
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <param name="uixProperties">Set uixProperties if performance improvement needed.</param>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function GetUixValues(dataRow As IDataRowObject, Optional uixProperties As System.ComponentModel.PropertyDescriptor() = Nothing) As Dictionary(Of String, Object)
        If dataRow Is Nothing Then
            Throw New ArgumentNullException(NameOf(dataRow))
        End If

        If uixProperties Is Nothing Then uixProperties = dataRow.GetUixProperties

        Dim result As New Dictionary(Of String, Object)

        If uixProperties Is Nothing OrElse uixProperties.Length = 0 Then Return result

        For Each uixKey In uixProperties
            ' Unlike GetPkValuesWithFldName, entries here are keyed by property name, not by field
            ' name.
            If Not result.ContainsKey(uixKey.Name) Then
                result.Add(uixKey.Name, uixKey.GetValue(dataRow))
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Return properties that are part of unique index key.
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Friend Function GetUixProperties(dataRow As IDataRowObject) As System.ComponentModel.PropertyDescriptor()
        If dataRow Is Nothing Then
            Throw New ArgumentNullException(NameOf(dataRow))
        End If

        Dim result As New List(Of System.ComponentModel.PropertyDescriptor)
        Dim tpProperties As System.ComponentModel.PropertyDescriptorCollection = System.ComponentModel.TypeDescriptor.GetProperties(dataRow.GetType)

        For Each tpProperty As System.ComponentModel.PropertyDescriptor In tpProperties
            Dim metaDta = tpProperty.GetEntityMemberMetadataAttribute
            If metaDta Is Nothing Then Continue For

            ' A property qualifies when its metadata marks it unique; the primary-key flag is not
            ' consulted, so a property can be returned by both this method and GetPkProperties.
            If metaDta.IsUnique Then result.Add(tpProperty)

        Next

        Return result.ToArray

    End Function

    ''' <summary>
    ''' Create Where statement in format <b>[ColName] = 'Col Visible Val' AND [ColName] = 'Col Visible Val'</b>
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <remarks></remarks>
    <Global.System.Runtime.CompilerServices.Extension()>
    Public Function CreateWhereByPkeys(dataRow As DataRowObject) As String
        If dataRow Is Nothing Then Throw New ArgumentNullException(NameOf(dataRow))

        ' With more than one key property, each comparison is wrapped in parentheses. For example,
        ' keys Id=5 and Code="O'Neil", mapped to columns ID and CODE, give ([ID] = 5) AND ([CODE]
        ' = 'O''Neil'), while a single key Id=5 gives [ID] = 5.
        Dim pKCount = dataRow.PkProperties.Length
        If dataRow.PkProperties.Length = 0 Then Return ""

        Dim sb As New System.Text.StringBuilder

        For Each pKeyProp In dataRow.PkProperties

            If sb.Length > 0 Then sb.Append(" AND ")
            If pKCount > 1 Then sb.Append("(")
            sb.Append("[")
            ' The bracketed name is the source column looked up from the property name, not the
            ' property name itself.
            sb.Append(dataRow.SourceColumnInfo(pKeyProp.Name))
            sb.Append("]")
            sb.Append(" = ")
            ' Numeric values are written unquoted, formatted with the invariant culture.
            If pKeyProp.PropertyType.IsNumericType Then
                sb.Append(Convert.ToString(pKeyProp.GetValue(dataRow), CultureInfo.InvariantCulture))
            Else
                Select Case pKeyProp.PropertyType
                    Case GetType(DateTime)
                        ' DateTime values use the sortable "s" pattern, yyyy-MM-ddTHH:mm:ss, with
                        ' invariant format info, so the text does not depend on the current
                        ' culture.
                        Dim tmpVal = CDate(pKeyProp.GetValue(dataRow))
                        sb.Append("'")
                        sb.Append(tmpVal.ToString("s", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                        sb.Append("'")
                    Case GetType(Guid)
                        ' The value is reparsed as a Guid so the literal has the standard
                        ' hyphenated form; a value that cannot be parsed throws here.
                        Dim tmpVal = New Guid(pKeyProp.GetValue(dataRow).ToString)
                        sb.Append("'")
                        sb.Append(tmpVal.ToString)
                        sb.Append("'")
                    Case Else
                        ' Other types are converted with CStr, and embedded single quotes are
                        ' doubled, so O'Neil becomes 'O''Neil'.
                        Dim tmpVal As String = CStr(pKeyProp.GetValue(dataRow))
                        sb.Append("'")
                        sb.Append(Replace(tmpVal, "'", "''"))
                        sb.Append("'")
                End Select

            End If
            If pKCount > 1 Then
                sb.Append(")")
            End If

        Next

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Create Where statement in format [ColName] = 'Col Visible Val' AND [ColName] = 'Col Visible Val'
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <remarks></remarks>
    <Global.System.Runtime.CompilerServices.Extension()>
    Public Function CreateWhereUIndexes(dataRow As DataRowObject) As String
        If dataRow Is Nothing Then Throw New ArgumentNullException(NameOf(dataRow))
        ' Here uixCount counts the unique-index properties. The clause is built exactly as in
        ' CreateWhereByPkeys.
        Dim uixCount = dataRow.UixProperties.Length
        ' A row without unique-index properties yields an empty string, which
        ' CreateWhereStatementForExport treats as absent.
        If dataRow.UixProperties.Length = 0 Then Return ""

        Dim sb As New System.Text.StringBuilder

        For Each uixKeyProp In dataRow.UixProperties

            If sb.Length > 0 Then sb.Append(" AND ")
            If uixCount > 1 Then sb.Append("(")
            sb.Append("[")
            sb.Append(dataRow.SourceColumnInfo(uixKeyProp.Name))
            sb.Append("]")
            sb.Append(" = ")
            If uixKeyProp.PropertyType.IsNumericType Then
                sb.Append(Convert.ToString(uixKeyProp.GetValue(dataRow), CultureInfo.InvariantCulture))
            Else
                Select Case uixKeyProp.PropertyType
                    Case GetType(DateTime)
                        Dim tmpVal = CDate(uixKeyProp.GetValue(dataRow))
                        sb.Append("'")
                        sb.Append(tmpVal.ToString("s", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                        sb.Append("'")
                    Case GetType(Guid)
                        Dim tmpVal = New Guid(uixKeyProp.GetValue(dataRow).ToString)
                        sb.Append("'")
                        sb.Append(tmpVal.ToString)
                        sb.Append("'")
                    Case Else
                        Dim tmpVal As String = CStr(uixKeyProp.GetValue(dataRow))
                        sb.Append("'")
                        sb.Append(Replace(tmpVal, "'", "''"))
                        sb.Append("'")
                End Select

            End If
            If uixCount > 1 Then
                sb.Append(")")
            End If

        Next

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Create Where statement for Export. This statement contines all uniqueIndexes and Primary Keys.
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <remarks></remarks>
    <Global.System.Runtime.CompilerServices.Extension()>
    Public Function CreateWhereStatementForExport(dataRow As DataRowObject) As String
        If dataRow Is Nothing Then Throw New ArgumentNullException(NameOf(dataRow))
        ' Both parts are built from the row's own PkProperties and UixProperties, each with the
        ' formatting rules of CreateWhereByPkeys.
        Dim pKWhere As String = dataRow.CreateWhereByPkeys
        Dim uixWhere As String = dataRow.CreateWhereUIndexes

        ' When both parts exist, each is parenthesised and they are joined with OR, so a record
        ' matches by key or by unique index; for example, [ID] = 5 and [CODE] = 'A' give ([ID] =
        ' 5) OR ([CODE] = 'A').
        If Not String.IsNullOrWhiteSpace(pKWhere) AndAlso Not String.IsNullOrWhiteSpace(uixWhere) Then
            Return "(" & pKWhere & ") OR (" & uixWhere & ")"
        End If

        ' Otherwise the non-blank part is returned alone, or an empty string when the row has
        ' neither key nor unique properties.
        If Not String.IsNullOrWhiteSpace(pKWhere) Then
            Return pKWhere
        End If

        If Not String.IsNullOrWhiteSpace(uixWhere) Then
            Return uixWhere
        End If

        Return ""
    End Function

End Module
