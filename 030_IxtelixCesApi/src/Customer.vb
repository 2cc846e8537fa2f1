Imports System.ComponentModel
Imports System.Xml.Serialization


''' <summary>
''' Serialized by Customers through XmlSerializer, which uses the public read/write properties
''' below.
''' </summary>
<Serializable()>
Public Class Customer
	Implements INotifyPropertyChanged

	Private _companyName As String
	Private _customerNumber As String
	Private _activeDirectoryKey As String
	Private _profileFilePath As String
	''' <summary>
	''' Nullable, so an unset date stays Nothing instead of Date.MinValue.
	''' </summary>
	Private _creationDate As Nullable(Of Date)
	Private _editDate As Nullable(Of Date)
	Private _editedBy As String
	Private _isInactive As Boolean
	Private _contactName As String
	Private _phone As String
	Private _street As String
	Private _plz As String

	''' <summary>
	''' Firmenname
	''' </summary>
	Public Property CompanyName() As String
		Get
			Return _companyName
		End Get
		Set(ByVal value As String)
			' Every setter raises PropertyChanged even when the value is unchanged.
			_companyName = value
			OnPropertyChanged("CompanyName")
		End Set
	End Property

	''' <summary>
	''' Kundennummer
	''' </summary>
	Public Property CustomerNumber() As String
		Get
			Return _customerNumber
		End Get
		Set(ByVal value As String)
			_customerNumber = value
			OnPropertyChanged("CustomerNumber")
		End Set
	End Property

	''' <summary>
	''' ActiveDirectory-Schlüsselname
	''' </summary>
	Public Property ActiveDirectoryKey() As String
		Get
			Return _activeDirectoryKey
		End Get
		Set(ByVal value As String)
			_activeDirectoryKey = value
			OnPropertyChanged("ActiveDirectoryKey")
		End Set
	End Property

	''' <summary>
	''' CesDateien-Pfad
	''' </summary>
	Public Property ProfileFilePath() As String
		Get
			Return _profileFilePath
		End Get
		Set(ByVal value As String)
			_profileFilePath = value
			OnPropertyChanged("ProfileFilePath")
		End Set
	End Property

	''' <summary>
	''' Erstelldatum
	''' </summary>
	Public Property CreationDate() As Nullable(Of Date)
		Get
			Return _creationDate
		End Get
		Set(ByVal value As Nullable(Of Date))
			_creationDate = value
			OnPropertyChanged("CreationDate")
		End Set
	End Property

	''' <summary>
	''' Bearbeitet am
	''' </summary>
	Public Property EditDate() As Nullable(Of Date)
		Get
			Return _editDate
		End Get
		Set(ByVal value As Nullable(Of Date))
			_editDate = value
			OnPropertyChanged("EditDate")
		End Set
	End Property

	''' <summary>
	''' Bearbeitet von
	''' </summary>
	Public Property EditedBy() As String
		Get
			Return _editedBy
		End Get
		Set(ByVal value As String)
			_editedBy = value
			OnPropertyChanged("EditedBy")
		End Set
	End Property

	Public Property IsInactive() As Boolean
		Get
			Return _isInactive
		End Get
		Set(ByVal value As Boolean)
			_isInactive = value
			OnPropertyChanged("IsInactive")
		End Set
	End Property

	Public Property ContactName() As String
		Get
			Return _contactName
		End Get
		Set(ByVal value As String)
			_contactName = value
			OnPropertyChanged("ContactName")
		End Set
	End Property

	Public Property Phone() As String
		Get
			Return _phone
		End Get
		Set(ByVal value As String)
			_phone = value
			OnPropertyChanged("Phone")
		End Set
	End Property

	Public Property Street() As String
		Get
			Return _street
		End Get
		Set(ByVal value As String)
			_street = value
			OnPropertyChanged("Street")
		End Set
	End Property

	Public Property PLZ() As String
		Get
			Return _plz
		End Get
		Set(ByVal value As String)
			_plz = value
			OnPropertyChanged("PLZ")
		End Set
	End Property

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' The names passed here must match the property names exactly, or bindings will not update.
	''' </summary>
	Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
	End Sub

	''' <summary>
	''' Ermittelt den Freigabenamen (Share)
	''' </summary>
	Public Function GetShareName() As String
		' Ist eigentlich nur der Name des 
		' Unterverzeichnisses
		If String.IsNullOrWhiteSpace(ProfileFilePath) Then
			' Without a path, the share name is the customer number plus "$", e.g. "10042" gives
			' "10042$".
			Return Me.CustomerNumber & "$"
		Else
			'Der pfad wird übersprungen
			Return System.IO.Path.GetFileName(Me.ProfileFilePath)
		End If
	End Function

	''' <summary>
	''' Ermittelt den Pfad zur Ces-Datei
	''' </summary>
	''' <param name="rootDir">Stammverzeichnis, das die Kundenverzeichnisse enthält.</param>
	Public Function GetCesFilePath(rootDir As String) As String
		' Also thrown for empty or whitespace input, not only for Nothing.
		If String.IsNullOrWhiteSpace(rootDir) Then Throw New ArgumentNullException("rootDir")
		' For example, "D:\Kunden" and customer "10042" give "D:\Kunden\10042\atusces.txt". If
		' CustomerNumber is Nothing, Path.Combine throws.
		Return System.IO.Path.Combine(rootDir, Me.CustomerNumber, "atusces.txt")
	End Function

End Class
