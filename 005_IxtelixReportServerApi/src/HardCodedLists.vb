' Provides fixed lookup tables for report-server settings: language letters, parameter type codes,
' application codes, comparison operators, logical connectors, export formats and the runtime's
' code pages. Each property builds its collection on first read and returns that same instance
' afterwards. Any change a caller makes to a returned list or dictionary is therefore seen by
' every later reader.
Imports System.Text
Public Module HardCodedLists

	Private _languages As Dictionary(Of Char, String)
	Public ReadOnly Property Languages As Dictionary(Of Char, String)
		Get
			If _languages Is Nothing Then
				' Each value repeats its key before the label, so 'D' maps to "D - Deutsch" and
				' can be shown as it is.
				_languages = New Dictionary(Of Char, String) From
					{
						{ "D"c, "D - Deutsch" },
						{ "F"c, "F - Französisch" },
						{ "I"c, "I - Italienisch" },
						{ "E"c, "E - Englisch" }
					}
			End If
			Return _languages
		End Get
	End Property

	''' <summary>
	''' ParTypen: 1 = Variable, 2 = Mehrfachselektion manuell, 3 = Mehrfachselektion Tabelle, 4 = Textfeld,
	''' 5 = Datum, 6 = Checkbox, 7 = Checkbox & Mehrfachselektion manuell, 8 = Checkbox & Mehrfachselektion Tabelle,
	''' 9 = Checkbox & Textfeld, 10 = Checkbox & Datum
	''' </summary>
	Private _parTypes As Dictionary(Of Integer, String)
	Public ReadOnly Property ParTypes As Dictionary(Of Integer, String)
		Get
			If _parTypes Is Nothing Then
				' Keys 1 to 10 follow the numeric codes documented above, and each label restates
				' its code.
				_parTypes = New Dictionary(Of Integer, String) From
					{
						{ 1, "1 - Variable" },
						{ 2, "2 - Manual Combobox" },
						{ 3, "3 - Table Combobox" },
						{ 4, "4 - Textbox" },
						{ 5, "5 - Datepicker" },
						{ 6, "6 - Checkbox" },
						{ 7, "7 - Checkbox & Manual ComboBox" },
						{ 8, "8 - Checkbox & Table Combobox" },
						{ 9, "9 - Checkbox & Textbox" },
						{ 10, "10 - Checkbox & Datepicker" }
					}
			End If
			Return _parTypes
		End Get
	End Property


	Private _appTypes As Dictionary(Of Integer, String)
	Public ReadOnly Property AppTypes As Dictionary(Of Integer, String)
		Get
			If _appTypes Is Nothing Then
				' Keys are sparse (0, 1, 2, 21, 25, 31, 99), so look codes up by key, not by
				' position.
				_appTypes = New Dictionary(Of Integer, String) From
					{
						{ 0, "0 - Overall" },
						{ 1, "1 - Vastum" },
						{ 2, "2 - Lic-Manager" },
						{ 21, "21 - Obolus" },
						{ 25, "25 - Columna" },
						{ 31, "31 - DBInterface" },
						{ 99, "99 - ReportServer" }
					}
			End If
			Return _appTypes
		End Get
	End Property

	Private _conditionsList As List(Of String)
	Public ReadOnly Property ConditionsList As List(Of String)
		Get
			If _conditionsList Is Nothing Then
				' Operators are held as literal text, including the word operator like.
				_conditionsList = New List(Of String) From {"<", "<=", "<>", "=", ">", ">=", "like"}
			End If
			Return _conditionsList
		End Get
	End Property

	Private _connectorList As List(Of String)
	Public ReadOnly Property ConnectorList As List(Of String)
		Get
			If _connectorList Is Nothing Then
				' The empty string is kept as the first entry, ahead of AND and OR.
				_connectorList= New List(Of String) From { "", "AND", "OR" }
			End If
			Return _connectorList
		End Get
	End Property

	Private _crExportFormats As Dictionary(Of Integer, String)
	Public ReadOnly Property CrExportFormats As Dictionary(Of Integer, String)
		Get
			If _crExportFormats Is Nothing Then
				' Only codes 0, 5 and 6 are offered, and 0 is labelled as not exporting.
				_crExportFormats = New Dictionary(Of Integer, String) From
					{
						{0, "0 - Nicht exportieren"},
						{5, "5 - CSV"},
						{6, "6 - Text"}
					}
			End If

			Return _crExportFormats
		End Get
	End Property

	Private _CrCodePages As Dictionary(Of Integer, String)
	Public ReadOnly Property CrCodePages As Dictionary(Of Integer, String)
		Get
			If _CrCodePages Is Nothing Then
				_CrCodePages = New Dictionary(Of Integer, String)

				' Keyed by code page number with the encoding's name, so 65001 maps to utf-8; the
				' entries depend on what the runtime reports.
				Dim codePageList = Encoding.GetEncodings()
				For Each enc In codePageList
					_CrCodePages.Add(enc.CodePage, enc.Name)
				Next
			End If

			Return _CrCodePages
		End Get
	End Property
End Module
