Imports System.IO
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel
Imports System.Windows.Forms

''' <summary>
''' Eine Collection von Kunden, gespeichert in einer Ces xml Datei
''' </summary>
Public Class Customers
	Inherits ObservableCollection(Of Customer)

#Region "Eigenschaften / Variablen"

	Private _filePath As String
	Private _CustomerFolder As String
	Public ReadOnly Property CustomerFolder As String
		Get
			Return _CustomerFolder
		End Get
	End Property

#End Region

#Region "Initialisierung"

	''' <summary>
	''' Lädt eine Ces-XML-Datei mit Kundenangaben
	''' </summary>
	''' <param name="filePath">Pfad zur Kunden-Xml-Datei (*.xml)</param>
	Friend Sub LoadCustomersFromXml(ByVal filePath As String)
		If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentNullException("filePath")
		' Path and folder are stored before loading, so SaveCustomersToXml() can write to this
		' path even if the file does not exist yet.
		_filePath = filePath

		' Den Ordnernamen speichern
		_CustomerFolder = Path.GetDirectoryName(filePath)
		' A missing file leaves an empty collection without an error.
		Clear()
		If File.Exists( _filePath) Then
			Try
				' Load and save must both use List(Of Customer) so the XML root element
				' matches.
				Dim xmlSerializer As New XmlSerializer(GetType(List(Of Customer)))
				Using fileSream As FileStream = New FileStream( _filePath, FileMode.Open)
					'Daten aus der Xml einlesen
					Dim tmpCList As List(Of Customer) = xmlSerializer.Deserialize(fileSream)

					' Element für Element in die Collection übertragen
					For Each customer As Customer In tmpCList
						Add(customer)
					Next

				End Using
			Catch ex As Exception
				' Deserialize runs before any Add, so after a read error the collection stays
				' empty. The path is dropped so the parameterless save cannot overwrite the file.
				_filePath = Nothing
				MessageBox.Show($"Fehler beim Laden der Kunden: {ex.Message}")
			End Try
		End If
	End Sub

	''' <summary>
	''' Throws ArgumentNullException if no path was ever loaded or saved, or the load failed.
	''' </summary>
	Friend Sub SaveCustomersToXml()
		SaveCustomersToXml(_filePath)
	End Sub
	''' <summary>
	''' Serialisiert und schreibt eine Liste (Sammlung) von Kunden in eine XML Datei
	'''	Falls die XML Datei existiert wird sie überschrieben.
	''' </summary>
	''' <param name="filePath">Pfad zur XML Datei (Kunden *.xml)</param>
	Friend Sub SaveCustomersToXml(ByVal filePath As String)

		If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentNullException("filePath")
		_filePath = filePath
		_CustomerFolder = Path.GetDirectoryName(filePath)
		' False truncates an existing file on open; if serializing then fails, the old content
		' is already gone.
		Using writer As New StreamWriter(filePath, False)
			Dim serializer As New XmlSerializer(GetType(List(Of Customer)))
			serializer.Serialize(writer, Me.ToList)
		End Using
	End Sub

#End Region

End Class
