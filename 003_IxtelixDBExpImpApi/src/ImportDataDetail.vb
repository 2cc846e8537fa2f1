' Holds one column of an import row: its name, position, declared type text and raw string value,
' plus facts about the target column (whether it exists, whether it is nullable, its parameter
' name). After construction, SetDataType parses the type text and decides IsBinary,
' UpdateTargetInfo fills the target facts, and ConvertValueToDbValue turns the string into a typed
' object for a command parameter. ConvertValueToDbValue needs SetDataType to have run first,
' because it reads DataTypeString. The Value getter swaps in a per-column replacement from the
' owning ImportData's TableInfo, so conversion and ToString both see the replaced text. Two
' instances are equal when their column names match, ignoring case.
Imports Ixtelix.Data.Info
Imports System.Text
Imports Ixtelix.Data.Core

Friend Class ImportDataDetail

#Region "Member Declarations"

    Private _DataType As String
    Private _DataTypeString As DataTypeString
    Private _Value As String
    ''' <summary>
    ''' Starts as True, so empty or "NULL" values convert to DBNull until UpdateTargetInfo reads the
    ''' real nullability of the column.
    ''' </summary>
    Private _AllowNull As Boolean = True
    Private _IsBinary As Boolean
    ''' <summary>
    ''' Counts as present until UpdateTargetInfo fails to find the column in the target schema.
    ''' </summary>
    Private _IsExistsInDB As Boolean = True
    ''' <summary>
    ''' Stays Nothing until UpdateTargetInfo finds the column in the target.
    ''' </summary>
    Private _ParamName As String
    Private _Index As Integer
    Private _ImportData As ImportData

#End Region

#Region "Constructor"

    Friend Sub New(ByVal impData As ImportData, ByVal colName As String, ByVal index As Integer)
        If impData Is Nothing Then Throw New ArgumentNullException("impData")
        If String.IsNullOrWhiteSpace(colName) Then Throw New ArgumentNullException("colName")
        ' The index becomes part of the MS SQL parameter name, so a negative value is rejected
        ' here.
        If index < 0 Then Throw New ArgumentException("Index darf nicht kleiner als 0 sein!", "index")

        Me._Index = index
        Me._ImportData = impData
        Me.ColumnName = colName
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property Index() As Integer
        Get
            Return Me._Index
        End Get
    End Property

    Public ReadOnly Property ImportData() As ImportData
        Get
            Return Me._ImportData
        End Get
    End Property

    Private _ColumnName As String

    Public Property ColumnName As String
        Get
            Return _ColumnName
        End Get
        Set(value As String)
            _ColumnName = value
        End Set
    End Property

    Public ReadOnly Property DataTypeString() As DataTypeString
        Get
            Return _DataTypeString
        End Get
    End Property

    Public ReadOnly Property DataType() As String
        Get
            Return _DataType
        End Get
    End Property

    Public Property Value() As String
        Get
            ' The stored text is not returned as is: a replacement configured for this column on
            ' the TableInfo wins. Each read repeats that lookup.
            Return CheckReplaceValue(ImportData.TableInfo, ColumnName, _Value)
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property

    Public Property AllowNull() As Boolean
        Get
            Return _AllowNull
        End Get
        Private Set(ByVal value As Boolean)
            _AllowNull = value
        End Set
    End Property

    Public ReadOnly Property IsBinary() As Boolean
        Get
            Return _IsBinary
        End Get
    End Property

    ''' <summary>
    ''' Column exists in the DB?
    ''' </summary>
    Public Property IsExistsInDB() As Boolean
        Get
            Return _IsExistsInDB
        End Get
        Private Set(ByVal value As Boolean)
            _IsExistsInDB = value
        End Set
    End Property

    ''' <summary>
    ''' Name des Parameters ohne Index-Nr
    ''' </summary>
    Public Property ParamName() As String
        Get
            Return _ParamName
        End Get
        Private Set(ByVal value As String)
            _ParamName = value
        End Set
    End Property

#End Region

    Friend Sub SetDataType(ByVal strValue As String)
        If String.IsNullOrWhiteSpace(strValue) Then Throw New ArgumentNullException("strValue")

        Me._DataTypeString = New DataTypeString(strValue)
        ' An unrecognised type does not stop the import: it falls back to a string type that keeps
        ' the parsed CharacterMax, so the column is imported as text of the same maximum length.
        If Me._DataTypeString.IdDataType = AtDataType.Undefined Then
            Me._DataTypeString = New DataTypeString(AtDataType.DbString, Me._DataTypeString.CharacterMax)
        End If

        ' The original text is kept even when the parsed type fell back to a string, and ToString
        ' shows it.
        Me._DataType = strValue

        ' Must run after _DataTypeString is assigned, because SetIsBinary reads DataTypeString
        ' together with ImportData.DbAppType.
        Me.SetIsBinary()
    End Sub

#Region "Methods"

    Friend Sub UpdateTargetInfo(dbInfo As DatabaseInfo)
        If dbInfo Is Nothing Then Throw New ArgumentNullException("dbInfo")

        ' Looks the column up by the owning table's name and this column's name.
        Dim col As ShemaColumn = dbInfo.GetColumn(ImportData.TableName, ColumnName)
        If col Is Nothing Then
            Me.IsExistsInDB = False
            ' When the column is missing, AllowNull and ParamName keep their earlier values.
            Exit Sub
        End If
        Me.IsExistsInDB = True
        Me.AllowNull = col.IsNullable

        If dbInfo.Provider = ProviderName.MsSql Then
            ' MS SQL gets a named parameter built from the column name and index; for example,
            ' column Name at index 3 gives "@pName3". Other providers use the positional "?"
            ' marker, so their parameters must be added in column order.
            Me.ParamName = "@p" & ColumnName & Me.Index.ToString()
        Else
            Me.ParamName = "?"
        End If
    End Sub

    Friend Function ConvertValueToDbValue() As Object
        ' Blank text and the literal NULL in any letter case both count as a null value.
        If String.IsNullOrWhiteSpace(Value) OrElse Value.Equals("NULL", StringComparison.CurrentCultureIgnoreCase) Then
            If AllowNull Then
                Return DBNull.Value
            Else
                ' A non-nullable column gets a type-specific default instead of DBNull.
                Return GetDefaultValue()
            End If
        Else
            Const msg As String = "Der Wert ""{0}"" aus der Spalte ""{1}"" konnte nicht in den Datentyp ""{2}"" konvertiert werden."
            Select Case Me.DataTypeString.IdDataType
                Case AtDataType.DbBoolean
                    ' "1" and "0" are checked first, then Boolean.TryParse, which accepts True or
                    ' False in any letter case. Any other text throws.
                    If Value.Equals("1") OrElse Value.Equals("0") Then
                        Return Value.Equals("1")
                    Else
                        Dim b As Boolean
                        If Boolean.TryParse(Value, b) Then
                            Return b
                        End If
                    End If
                    Throw New InvalidOperationException(String.Format(msg, Value, Me.ColumnName, Me.DataTypeString.IdDataType.ToString))
                Case AtDataType.DbDateTime, AtDataType.DbDateOnly
                    Dim dt As DateTime
                    ' Tries the fixed day.month.year hour:minute:second.millisecond layout first.
                    ' With a Nothing provider, TryParseExact uses the current culture. After that
                    ' comes a general parse, which also depends on the culture.
                    If DateTime.TryParseExact(Value, "dd.MM.yyyy HH:mm:ss.fff", Nothing, System.Globalization.DateTimeStyles.None, dt) Then
                        Return dt
                    ElseIf DateTime.TryParse(Value, dt) Then
                        Return dt
                    End If
                    Throw New InvalidOperationException(String.Format(msg, Value, Me.ColumnName, Me.DataTypeString.IdDataType.ToString))
                Case AtDataType.DbDecimal
                    Dim cur As Decimal
                    ' Decimal, Double and Single parsing use the current culture, so the decimal
                    ' separator follows the machine's settings.
                    If Decimal.TryParse(Value, cur) Then
                        Return cur
                    End If
                    Throw New InvalidOperationException(String.Format(msg, Value, Me.ColumnName, Me.DataTypeString.IdDataType.ToString))
                Case AtDataType.DbDouble
                    Dim ln As Double
                    If Double.TryParse(Value, ln) Then
                        Return ln
                    End If
                    Throw New InvalidOperationException(String.Format(msg, Value, Me.ColumnName, Me.DataTypeString.IdDataType.ToString))
                Case AtDataType.DbUUId
                    Dim uId As Guid
                    If Guid.TryParse(Value, uId) Then
                        Return uId
                    End If
                    Throw New InvalidOperationException(String.Format(msg, Value, Me.ColumnName, Me.DataTypeString.IdDataType.ToString))
                Case AtDataType.DbSingle
                    Dim sn As Single
                    If Single.TryParse(Value, sn) Then
                        Return sn
                    End If
                    Throw New InvalidOperationException(String.Format(msg, Value, Me.ColumnName, Me.DataTypeString.IdDataType.ToString))
                Case AtDataType.DbString
                    Return Me.GetValidValue()
                Case AtDataType.DbBinary
                    ' Binary content is never taken from the text value; it is always written as
                    ' DBNull.
                    Return DBNull.Value
                ' IndexNo values are parsed the same way as 32-bit integers.
                Case AtDataType.DbInt32, AtDataType.IndexNo
                    Dim n_of_export As Integer
                    If Int32.TryParse(Value, n_of_export) Then
                        Return n_of_export
                    End If
                    Throw New InvalidOperationException(String.Format(msg, Value, Me.ColumnName, Me.DataTypeString.IdDataType.ToString))
                Case Else
                    ' Reached for any other type id. Undefined cannot reach this point after
                    ' SetDataType, because SetDataType replaces it with a string type.
                    Throw New InvalidOperationException("Ungültiger AtDataType!")
            End Select
        End If
    End Function

    ''' <summary>
    ''' Supplies the value for a non-nullable column whose text is blank or NULL.
    ''' </summary>
    Private Function GetDefaultValue() As Object
        Select Case DataTypeString.IdDataType
            Case AtDataType.DbBoolean
                Return False
            Case AtDataType.DbDateTime, AtDataType.DbDateOnly
                ' Date columns get a fixed date literal.
                Return #1/1/1900#
            Case AtDataType.DbDecimal, AtDataType.DbDouble, _
                AtDataType.DbInt32, AtDataType.IndexNo, AtDataType.DbSingle
                ' All numeric types get a boxed Integer 0, whatever the column's exact numeric
                ' type.
                Return 0
            Case AtDataType.DbUUId
                Return Guid.Empty
            Case AtDataType.DbString
                Return String.Empty
            Case AtDataType.DbBinary
                Return DBNull.Value
            Case Else
                Return DBNull.Value
        End Select
    End Function

    Private Sub SetIsBinary()
        ' Maps the type id to the provider's type name for this DB app type. The string overload
        ' of IsBinary then matches binary, varbinary, image or long binary, ignoring case.
        Me._IsBinary = ReadData.IsBinary(DatabaseInfo.GetDataType(DataTypeString.IdDataType, ImportData.DbAppType))
    End Sub

    Private Function CheckReplaceValue(tableInfo As TableInfo, colName As String, origValue As String) As String
        ' Only a Nothing replacement keeps the original, so an empty-string replacement still
        ' replaces the value.
        If tableInfo Is Nothing Then Return origValue
        Dim replaceValue As String = tableInfo.GetReplaceValue(colName)
        If replaceValue Is Nothing Then Return origValue
        Return replaceValue
    End Function

    ''' <summary>
    ''' Returns: Column and value.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Produces text such as "Name {type text} (Value: abc)"; the value part is left out when
        ' the value is blank.
        Dim result As New StringBuilder
        result.Append(ColumnName)
        result.Append(" {" & DataType & "}")
        If Not String.IsNullOrWhiteSpace(Value) Then
            result.Append(" (Value: ")
            result.Append(Value)
            result.Append(")")
        End If
        Return result.ToString
    End Function

    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        ' The runtime types must match exactly, so an instance of a derived type never counts as
        ' equal.
        If obj Is Nothing OrElse Not Me.GetType.Equals(obj.GetType) Then
            Return False
        Else
            Return ImportDataDetail.Equals(Me, CType(obj, ImportDataDetail))
        End If
    End Function

    ''' <summary>
    ''' Two Nothing arguments count as equal. Otherwise only ColumnName is compared, ignoring case
    ''' under the current culture; type, value and index are not compared.
    ''' </summary>
    Public Overloads Shared Function Equals(objA As ImportDataDetail, objB As ImportDataDetail) As Boolean
        If objA Is Nothing Then
            If objB Is Nothing Then
                Return True
            Else
                Return False
            End If
        End If
        If objB Is Nothing Then
            Return False
        ElseIf Not String.Equals(objA.ColumnName, objB.ColumnName, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If

        ' Ok, they are the same.
        Return True
    End Function

#End Region

End Class
