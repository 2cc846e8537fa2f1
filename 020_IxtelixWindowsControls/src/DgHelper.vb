' Maps WPF DataGrid columns to properties of the bound item type and records, per column, what an
' Excel export needs to format it. GetBinding and GetPropertyName find a column's binding path.
' GetDgColExpHelpers matches visible columns to item properties by that path and returns them in
' display order. Each DgColExpHelper precomputes type flags and an Excel format pattern from its
' property, expanding standard formats with the module's shared date and number format info.
Imports System.Globalization
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Ixtelix.Data

''' <summary>
''' Hilfsfunktionen für DataGrid Spalten
''' </summary>
Friend Module DgHelper
	''' <summary>
	''' Created once for the module and shared by every DgColExpHelper to expand standard format
	''' strings into custom patterns.
	''' </summary>
	Friend dtfi As DateTimeFormatInfo = DataGridExcelExport.GetDateTimeFormatInfo()
	Friend nfi As NumberFormatInfo = DataGridExcelExport.GetNumberFormatInfo()

	''' <summary>
	''' Combo-box and item-select columns try SelectedItemBinding, then SelectedValueBinding, then
	''' TextBinding; other columns use DataGridBoundColumn.Binding. Template columns, or bindings
	''' that are not a plain Binding such as a MultiBinding, give Nothing.
	''' </summary>
	Public Function GetBinding(ByVal dgCol As DataGridColumn) As Binding
		If dgCol Is Nothing Then
			Throw New ArgumentNullException("dgCol")
		End If

		Dim result As Binding = Nothing
		If TypeOf dgCol Is DataGridComboBoxColumn Then
			Dim cboCol As DataGridComboBoxColumn = TryCast(dgCol, DataGridComboBoxColumn)
			If cboCol IsNot Nothing Then
				Dim colBinding As Binding = If(TryCast(cboCol.SelectedItemBinding, Binding), TryCast(cboCol.SelectedValueBinding, Binding))
				If colBinding Is Nothing Then
					colBinding = TryCast(cboCol.TextBinding, Binding)
				End If
				result = colBinding
			End If
		ElseIf TypeOf dgCol Is DataGridItemSelectColumn Then
			Dim selectCol As DataGridItemSelectColumn = TryCast(dgCol, DataGridItemSelectColumn)
			If selectCol IsNot Nothing Then
				Dim colBinding As Binding = If(TryCast(selectCol.SelectedItemBinding, Binding), TryCast(selectCol.SelectedValueBinding, Binding))
				If colBinding Is Nothing Then
					colBinding = TryCast(selectCol.TextBinding, Binding)
				End If
				result = colBinding
			End If
		Else
			Dim boundCol As DataGridBoundColumn = TryCast(dgCol, DataGridBoundColumn)
			If boundCol IsNot Nothing Then
				result = TryCast(boundCol.Binding, Binding)
			End If
		End If
		Return result
	End Function

	Public Function GetPropertyName(ByVal dgCol As DataGridColumn) As String
		If dgCol Is Nothing Then
			Throw New ArgumentNullException("dgCol")
		End If

		' Nothing here means the column has no usable binding, so the property match later skips
		' it.
		Dim colBinding As Binding = GetBinding(dgCol)
		If colBinding Is Nothing Then
			Return Nothing
		End If
		Return Core.DataGridHelper.GetPathFromBinding(colBinding)
	End Function

	''' <summary>
	''' With no columns prps is left unchanged; otherwise it is replaced by the matched properties
	''' of the visible columns in display order, and the helper list itself is discarded.
	''' </summary>
	Friend Sub ReOrderProps(ByVal dataGrid As DataGrid, ByRef prps As PropertyInfo())
		If dataGrid Is Nothing Then
			Throw New ArgumentNullException("dataGrid")
		End If

		If dataGrid.Columns.Count <> 0 Then
			GetDgColExpHelpers(dataGrid, prps)
		End If
	End Sub

	Friend Function GetDgColExpHelpers(ByVal dataGrid As DataGrid, Optional ByRef prps As PropertyInfo() = Nothing) As List(Of DgColExpHelper)
		If dataGrid Is Nothing Then
			Throw New ArgumentNullException("dataGrid")
		End If

		' With no items there is no instance to inspect, so an empty list is returned and prps
		' stays as passed.
		If dataGrid.Items.Count = 0 Then
			Return New List(Of DgColExpHelper)
		End If

		' Without given properties the first item's type decides: GetPropertiesForGrid first, then
		' all public properties if that yields none, so every row is treated as having that type.
		If prps Is Nothing Then
			Dim item As Object = dataGrid.Items(0)
			prps = item.GetType.GetPropertiesForGrid
			If prps.Length = 0 Then
				prps = item.GetType.GetProperties
			End If
		End If

		Dim result As New List(Of DgColExpHelper)
		' i is the position in the Columns collection while DisplayIndex is the on-screen
		' position; hidden columns and columns whose path names no property are dropped.
		For i As Integer = 0 To dataGrid.Columns.Count - 1
			Dim col As DataGridColumn = dataGrid.Columns(i)
			If col.Visibility = Visibility.Visible Then
				Dim prp As PropertyInfo = FindProperty(prps, GetPropertyName(col))
				If prp IsNot Nothing Then
					result.Add(New DgColExpHelper(i, col.DisplayIndex, prp))
				End If
			End If
		Next

		' Example: column 0 bound to Name at DisplayIndex 1 and column 1 bound to Amount at
		' DisplayIndex 0 give prps {Amount, Name} and helpers in the same order, each keeping its
		' original Index.
		prps = result.Where(Function(itm) itm.PropertyInfo IsNot Nothing).
			OrderBy(Function(itm) itm.DisplayIndex).
			Select(Function(itm) itm.PropertyInfo).
			ToArray
		Return New List(Of DgColExpHelper)(result.OrderBy(Function(itm) itm.DisplayIndex))
	End Function

	Private Function FindProperty(ByVal prps As PropertyInfo(), ByVal name As String) As PropertyInfo
		If prps Is Nothing Then
			Return Nothing
		End If
		If prps.Length = 0 Then
			Return Nothing
		End If
		' Names match case-insensitively under invariant rules, and the first match wins when two
		' differ only by case.
		Return prps.Where(Function(itm) String.Equals(itm.Name, name, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
	End Function
End Module

''' <summary>
''' Alles, was mit der Auswahl von Spalten zum Excel-Export zu tun hat
''' </summary>
Friend Class DgColExpHelper
	''' <summary>
	''' Derived values are computed once here; with Nothing propertyInfo every flag stays False and
	''' the name and patterns stay Nothing. CustomFormat and the flags must be set before
	''' GetCustomFormatPattern runs, since the pattern is built from them.
	''' </summary>
	Public Sub New(ByVal index As Integer, ByVal displayIndex As Integer, ByVal propertyInfo As PropertyInfo)
		_Index = index
		_DisplayIndex = displayIndex
		_PropertyInfo = propertyInfo
		If propertyInfo IsNot Nothing Then
			_PropertyName = propertyInfo.Name
			_IsNumericType = Ixtelix.Core.TypeExtensions.IsNumericType(propertyInfo.PropertyType)
			_IsNumericWithDecimalsType = Ixtelix.Core.TypeExtensions.IsNumericWithDecimalsType(propertyInfo.PropertyType)
			_IsDateType = Ixtelix.Core.TypeExtensions.IsDateType(propertyInfo.PropertyType)
			_IsBooleanType = Ixtelix.Core.TypeExtensions.IsBooleanType(propertyInfo.PropertyType)
			_CustomFormat = propertyInfo.GetFormat
			_CustomFormatPattern = GetCustomFormatPattern()
		End If
	End Sub

	Private _Index As Integer
	Private _DisplayIndex As Integer
	Private _PropertyName As String
	Private _IsNumericType As Boolean
	Private _IsNumericWithDecimalsType As Boolean
	Private _IsDateType As Boolean
	Private _IsBooleanType As Boolean
	Private _CustomFormat As String
	Private _CustomFormatPattern As String
	Private _PropertyInfo As PropertyInfo

	''' <summary>
	''' The only writable state, left at 0 until a caller assigns it.
	''' </summary>
	Private _StyleIndex As UInt32

	Public ReadOnly Property Index As Integer
		Get
			Return _Index
		End Get
	End Property

	Public ReadOnly Property DisplayIndex As Integer
		Get
			Return _DisplayIndex
		End Get
	End Property

	Public ReadOnly Property PropertyName As String
		Get
			Return _PropertyName
		End Get
	End Property

	Public ReadOnly Property IsNumericType As Boolean
		Get
			Return _IsNumericType
		End Get
	End Property

	Public ReadOnly Property IsNumericWithDecimalsType As Boolean
		Get
			Return _IsNumericWithDecimalsType
		End Get
	End Property

	Public ReadOnly Property IsDateType As Boolean
		Get
			Return _IsDateType
		End Get
	End Property

	Public ReadOnly Property IsBooleanType As Boolean
		Get
			Return _IsBooleanType
		End Get
	End Property

	Public ReadOnly Property CustomFormat As String
		Get
			Return _CustomFormat
		End Get
	End Property

	Public ReadOnly Property CustomFormatPattern As String
		Get
			Return _CustomFormatPattern
		End Get
	End Property

	Public ReadOnly Property PropertyInfo As PropertyInfo
		Get
			Return _PropertyInfo
		End Get
	End Property

	Public Property StyleIndex As UInt32
		Get
			Return _StyleIndex
		End Get
		Set(value As UInt32)
			_StyleIndex = value
		End Set
	End Property

	''' <summary>
	''' Typerkennung Zahlen und Datum
	''' </summary>
	Private Function GetCustomFormatPattern() As String
		' Checks run date, then decimal numeric, then other numeric, so a type flagged as both
		' numeric kinds gets the decimal pattern. Examples: a date with no format expands "g", one
		' with "d" expands that letter, and "dd.MM.yyyy" is returned unchanged.
		If Me.IsDateType Then
			If String.IsNullOrWhiteSpace(Me.CustomFormat) Then
				Return DataGridExcelExport.ExpandStandardFormatToCustomPattern(DgHelper.dtfi, "g"c)
			Else
				If Me.CustomFormat.Length = 1 Then
					Return DataGridExcelExport.ExpandStandardFormatToCustomPattern(DgHelper.dtfi, CChar(Me.CustomFormat))
				Else
					Return Me.CustomFormat
				End If
			End If
		ElseIf Me.IsNumericWithDecimalsType Then
			If String.IsNullOrWhiteSpace(Me.CustomFormat) Then
				Return "#,##0.00"
			Else
				Return DataGridExcelExport.ExpandStandardFormatToCustomPattern(DgHelper.nfi, Me.CustomFormat)
			End If
		ElseIf Me.IsNumericType Then
			If String.IsNullOrWhiteSpace(Me.CustomFormat) Then
				Return "#,##0"
			Else
				Return DataGridExcelExport.ExpandStandardFormatToCustomPattern(DgHelper.nfi, Me.CustomFormat)
			End If
		ElseIf Me.IsBooleanType Then
			' Booleans get no pattern; any other type falls back to "@", the Excel text format.
			Return Nothing
		Else
			Return "@"
		End If
	End Function
End Class
