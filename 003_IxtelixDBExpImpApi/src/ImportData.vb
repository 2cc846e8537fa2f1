' Holds the column layout and the current row of one table read from a dump, one ImportDataDetail
' per column in file order. UpdateColumns rebuilds the columns from a list of names. UpdateTypes
' and UpdateValues then require a list of exactly that length, so they must follow it. UpdateTypes
' also sets the binary-data flag, a fallback primary key and the list of binary files stored with
' the dump. UpdateTargetInfos fills in facts about the target database, which CreateDataTable uses
' to choose the columns of a bulk-import table. Inserting a duplicate column throws.
Imports System.IO.Compression
Imports System.Text
Imports System.Collections.ObjectModel
Imports Ixtelix.Data.Info

Friend Class ImportData
    Inherits Collection(Of ImportDataDetail)

    Private _PrimaryKey As String()
    Private _HasBinaryData As Boolean
    Private _HasIdentity As Boolean
    Private _IsExistsInDB As Boolean

    ''' <summary>
    ''' Used by ToString; for example "Customer - Rows: 1,250 - Columns: 12", with the row count
    ''' formatted under the current culture.
    ''' </summary>
    Public ReadOnly Property DisplayInfo As String
        Get
            Dim ret As New StringBuilder()
            ret.Append(TableName)
            ret.Append(" - Rows: ")
            ret.Append(RowCount.ToString("N0"))
            ret.Append(" - Columns: ")
            ret.Append(Count.ToString())
            If HasBinaryData Then
                ret.Append(" [Has binary data]")
            End If
            Return ret.ToString()
        End Get
    End Property

    Public ReadOnly Property DataDumpFile As DataDumpFile

    Public ReadOnly Property DbAppType As DBAppType

    Public ReadOnly Property TableName As String

    Public ReadOnly Property TableInfo As TableInfo

    Public Property PrimaryKey As String()
        Get
            Return _PrimaryKey
        End Get
        Private Set(value As String())
            _PrimaryKey = value
        End Set
    End Property

    Public ReadOnly Property HasPrimaryKey As Boolean
        Get
            If _PrimaryKey Is Nothing OrElse _PrimaryKey.Length = 0 Then
                Return False
            End If

            Return True
        End Get

    End Property

    Public Property HasBinaryData As Boolean
        Get
            Return _HasBinaryData
        End Get
        Private Set(value As Boolean)
            _HasBinaryData = value
        End Set
    End Property

    Public Property HasIdentity As Boolean
        Get
            Return _HasIdentity
        End Get
        Private Set(value As Boolean)
            _HasIdentity = value
        End Set
    End Property

    Public Property IsExistsInDB As Boolean
        Get
            Return _IsExistsInDB
        End Get
        Private Set(value As Boolean)
            _IsExistsInDB = value
        End Set
    End Property

    Public ReadOnly Property BinaryFileNames As List(Of String) = New List(Of String)

    Public ReadOnly Property RowCount As Integer
        Get
            ' When both bounds are zero, no value range was set and 0 is returned. Otherwise the
            ' range is inclusive, so start 5 and end 14 give 10 rows.
            If ValueEndLine = Nothing AndAlso ValueStartLine = Nothing Then Return Nothing
            Return ValueEndLine - ValueStartLine + 1
        End Get
    End Property

    Public Property ValueStartLine As Integer

    Public Property ValueEndLine As Integer

    ''' <summary>
    ''' This constructor leaves DataDumpFile unset, so LoadBinaryFileNames does nothing and
    ''' HasBinaryData reflects only the column types.
    ''' </summary>
    <Obsolete("Temporary helper function for refactoring")>
    Public Sub New(tableInfo As TableInfo, dbAppType As DBAppType)
        If tableInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(tableInfo))
        End If
        _DbAppType = dbAppType
        _TableInfo = tableInfo
        _TableName = TableInfo.TableName
    End Sub

    Public Sub New(dataDumpFile As DataDumpFile, tableInfo As TableInfo)
        If dataDumpFile Is Nothing Then
            Throw New ArgumentNullException(NameOf(dataDumpFile))
        End If
        If tableInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(tableInfo))
        End If

        _DataDumpFile = dataDumpFile
        _TableInfo = tableInfo
        _TableName = TableInfo.TableName
        ' When the DataDumpFile has no dump file, the application type falls back to
        ' InfoMasterApp.
        _DbAppType = If(DataDumpFile.DumpFile?.DbAppType, DBAppType.InfoMasterApp)
    End Sub

    ''' <summary>
    ''' The detail receives its owning collection and its zero-based position. InsertItem throws if
    ''' an equal detail is already present.
    ''' </summary>
    Public Sub Add(impData As ImportData, colName As String, index As Integer)
        MyBase.Add(New ImportDataDetail(impData, colName, index))
    End Sub

    Public Sub UpdateColumns(arrayList As List(Of String))
        If arrayList Is Nothing Then
            Throw New ArgumentNullException(NameOf(arrayList))
        End If

        ' Clearing first means a second call replaces the existing columns rather than appending
        ' to them. The index follows list order, so "Id" and "Name" get 0 and 1.
        Me.Clear()
        Dim index As Integer = 0
        For Each colName As String In arrayList
            Me.Add(Me, colName, index)
            index += 1
        Next
    End Sub

    Public Sub UpdateTypes(arrayList As List(Of String))
        If arrayList Is Nothing Then
            Throw New ArgumentNullException(NameOf(arrayList))
        End If

        ' Types are matched to columns by position, so this list must describe the same columns,
        ' in the same order, as the list given to UpdateColumns.
        If arrayList.Count <> Me.Count Then
            Throw New ArgumentException("Das übergebene Array hat nicht dieselbe Grösse, achten sie darauf, dass das Array diselbe grösse hat wie der aktuelle Count.", NameOf(arrayList))
        End If
        For i As Integer = 0 To arrayList.Count - 1
            Items(i).SetDataType(arrayList(i))
            If HasBinaryData = False AndAlso Items(i).IsBinary Then
                HasBinaryData = True
            End If
        Next
        ' When no key is known yet, the first column whose name ends with "Key" (ignoring case)
        ' becomes a one-column key. For "Id", "CustomerKey", "OrderKey" that gives
        ' {"CustomerKey"}. UpdateTargetInfos later replaces it with the database's own keys.
        If (PrimaryKey Is Nothing OrElse PrimaryKey.Length = 0) Then
            Dim firstPkColId As String = Me.Where(Function(itm) itm.ColumnName.EndsWith("Key", StringComparison.InvariantCultureIgnoreCase)).Select(Function(itm) itm.ColumnName).FirstOrDefault()

            If Not String.IsNullOrWhiteSpace(firstPkColId) Then
                PrimaryKey = New String() {firstPkColId}
            End If
        End If
        ' When a dump file is attached, this scan overwrites the binary flag set from the column
        ' types above, so the flag then reflects whether files exist.
        LoadBinaryFileNames()
    End Sub

    Friend Sub UpdateTargetInfos(dbInfo As DatabaseInfo)
        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If
        IsExistsInDB = dbInfo.ExistsTable(TableName)
        ' This overwrites any key guessed by UpdateTypes.
        PrimaryKey = dbInfo.GetPrimaryKeys(TableName).ToPkColArray
        HasIdentity = dbInfo.HasIdentityColumn(TableName)
        For Each itm As ImportDataDetail In Me
            itm.UpdateTargetInfo(dbInfo)
        Next
    End Sub

    Private Sub LoadBinaryFileNames()
        BinaryFileNames.Clear()
        If Not DataDumpFile Is Nothing Then
            Dim dFile As DumpFile = Me.DataDumpFile.DumpFile
            Dim dataBinDir As String = Nothing
            Dim ret As List(Of String) = Nothing
            ' If DumpFile is Nothing this condition is false, so the folder branch under RootDir
            ' is used.
            If dFile?.IsArchive Then
                dataBinDir = IO.Path.Combine("BinaryData", TableName)

                ' Keeps the entries whose folder is BinaryData/<TableName>, compared ignoring
                ' case. The folder entry itself has an empty Name and is removed below.
                ret = dFile.Archive.ZipArchive.Entries.Where(Function(itm) String.Equals(IO.Path.GetDirectoryName(itm.FullName), dataBinDir, StringComparison.CurrentCultureIgnoreCase)).Select(Function(itm) itm.Name).ToList()
                If ret.Count = 1 AndAlso String.IsNullOrWhiteSpace(ret(0)) Then
                    ret.Clear()
                End If
                ret.RemoveAll(Function(itm) String.IsNullOrEmpty(itm))
            Else
                dataBinDir = IO.Path.Combine(DataDumpFile.RootDir, "BinaryData", TableName)
                If IO.Directory.Exists(dataBinDir) Then
                    ret = IO.Directory.GetFiles(dataBinDir).Select(Function(itm) IO.Path.GetFileName(itm)).ToList()
                End If
            End If
            ' If no files are found, HasBinaryData becomes False, whatever the column types said.
            If ret Is Nothing OrElse ret.Count = 0 Then
                HasBinaryData = False
                Return
            End If
            HasBinaryData = True
            BinaryFileNames.AddRange(ret)
        End If
    End Sub

    Public Sub UpdateValues(arrayList As List(Of String))
        If arrayList Is Nothing Then
            Throw New ArgumentNullException(NameOf(arrayList))
        End If

        If arrayList.Count <> Count Then
            Throw New ArgumentException("Das übergebene Array hat nicht dieselbe Grösse, achten sie darauf, dass das Array diselbe grösse hat wie der aktuelle Count.", NameOf(arrayList))
        End If
        For i As Integer = 0 To arrayList.Count - 1
            ' Values are assigned by position: the detail at index i takes the i-th value of the
            ' row.
            Items(i).Value = arrayList(i)
        Next
    End Sub

    Public Function IsPkColumn(colName As String) As Boolean
        If PrimaryKey Is Nothing Then Return False
        If PrimaryKey.Length = 0 Then Return False

        ' Matching ignores case, so "customerkey" counts as a key column when the key is
        ' "CustomerKey".
        If String.IsNullOrWhiteSpace(PrimaryKey.Where(Function(itm) String.Equals(itm, colName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault()) Then
            Return False
        Else
            Return True
        End If
    End Function

    Friend Function CreateDataTable() As DataTable
        Dim dt As New DataTable With {
            .TableName = TableName,
            .Locale = Globalization.CultureInfo.InvariantCulture
        }
        For Each columnInfo As ImportDataDetail In Me
            ' Columns missing from the target table are left out, so the DataTable can have fewer
            ' columns than the dump.
            If columnInfo.IsExistsInDB Then

                Dim dataType As Type = DataTypeConversion.GetDotNetType(columnInfo.DataTypeString.IdDataType)

                If dataType Is Nothing Then
                    Throw New InvalidOperationException("DATA TYPE ERROR ON BULK IMPORT")
                End If
                Dim dataColumn As New DataColumn(columnInfo.ColumnName, dataType)
                Dim cMax = columnInfo.DataTypeString.CharacterMax
                ' A value of -1 means no length limit, so MaxLength is left at its default.
                If cMax <> -1 Then
                    dataColumn.MaxLength = cMax
                End If
                dataColumn.AllowDBNull = columnInfo.AllowNull
                dt.Columns.Add(dataColumn)
            End If
        Next
        Return dt
    End Function

    Public Function Exists(columnInfo As ImportDataDetail) As Boolean
        If columnInfo Is Nothing Then Return False
        ' Whether two details count as equal is decided by ImportDataDetail.Equals.
        If Me.Where(Function(itm) ImportDataDetail.Equals(itm, columnInfo)).Count() = 0 Then
            Return False
        End If
        Return True
    End Function

    Public Function Find(colName As String) As ImportDataDetail
        If String.IsNullOrWhiteSpace(colName) Then Return Nothing
        Return Me.Where(Function(itm) String.Equals(itm.ColumnName, colName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault()
    End Function

    Public Overrides Function ToString() As String
        Return DisplayInfo
    End Function


    Protected Overrides Sub InsertItem(index As Integer, item As ImportDataDetail)
        ' A Nothing item skips the duplicate check.
        If item IsNot Nothing AndAlso Exists(item) Then
            Throw New InvalidOperationException(String.Format("Die Spalte mit dem Namen ""{0}"" wurde der Liste bereits hinzugefügt.", item.ColumnName))
        End If
        MyBase.InsertItem(index, item)
    End Sub


End Class
