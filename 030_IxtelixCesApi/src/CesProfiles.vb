''' <summary>
''' Profile names are kept unique, compared case-insensitively, through Add.
''' </summary>
Public Class CesProfiles
	Inherits Ixtelix.Core.EditableObjectsExtended(Of CesProfile)

	Private ReadOnly _cesFile As CesFile

	Friend Sub New(cesFile As CesFile)
		If cesFile Is Nothing Then Throw New ArgumentNullException("cesFile")
		_cesFile = cesFile
	End Sub

	''' <summary>
	''' Uses MyBase.Add, so duplicate names in the list are not rejected here.
	''' </summary>
	Friend Sub New(cesFile As CesFile, list As List(Of CesProfile))
		If cesFile Is Nothing Then Throw New ArgumentNullException("cesFile")
		If list Is Nothing Then Throw New ArgumentNullException("list")
		_cesFile = cesFile

		For Each profile As CesProfile In list
			MyBase.Add(profile)
		Next
	End Sub


	''' <summary>
	''' Zugehörige Ces-Datei
	''' </summary>
	Public ReadOnly Property CesFile() As CesFile
		Get
			Return _cesFile
		End Get
	End Property

	''' <summary>
	''' Ermittelt ein Profil anhand des Namens aus der Liste
	''' </summary>
	Default Public Overloads ReadOnly Property Item(ByVal name As String) As CesProfile
		Get
			' Returns Nothing for an unknown, empty or Nothing name.
			Return Find(name)
		End Get
	End Property

	''' <summary>
	''' Neues Profil erstellen - Profil wird in Collection eingefügt
	''' </summary>
	Public Overloads Sub Add(ByVal profile As CesProfile)
		If profile Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein!", "profile")
		'Namensabgleich ---> Eindeutigkeit
		Dim retProfile As CesProfile = Find(profile.Name)
		' "demo" and "Demo" count as the same name.
		If retProfile IsNot Nothing Then Throw New ArgumentException(String.Concat("Ein Profil mit dem Namen """, profile.Name, """ existiert bereits in der Liste"), "profile")
		MyBase.Add(profile)

	End Sub

	''' <summary>
	''' Profil löschen
	''' </summary>
	Public Overloads Sub Remove(ByVal profile As CesProfile)
		If profile Is Nothing Then Throw New ArgumentException("Objekt muss instanziert sein!", "profile")
		' Gibt es profil überhaupt
		Dim retProfile As CesProfile = Find(profile.Name)
		' Nothing is removed when no profile with that name exists.
		If retProfile IsNot Nothing Then
			MyBase.Remove(profile)
		End If
	End Sub

	''' <summary>
	''' Ermittelt das Element aus der Listung
	''' </summary>
	''' <param name="name">Name des Profils</param>
	''' <returns>Gefundene Profil oder Nothing</returns>
	Public Function Find(ByVal name As String) As CesProfile
		If name Is Nothing OrElse String.IsNullOrEmpty(name) Then
			Return Nothing
		End If

		For Each profile As CesProfile In Me
			' The invariant upper-case comparison makes the match culture-independent.
			If profile.Name.ToUpperInvariant = name.ToUpperInvariant Then
				Return profile
			End If
		Next

		Return Nothing
	End Function

	''' <summary>
	''' Override function (to set the initial value in add new row). See VB.Net language reference on MSDN for more info
	''' </summary>
	Protected Overrides Function AddNewCore() As Object
		Dim tmpprofile As New CesProfile(_cesFile)
		' Goes through Add, so rows added by a bound grid are also checked for unique names.
		Add(tmpprofile)
		Return tmpprofile
	End Function

	Public Sub SetDefaultSort()
		Sort = "ProductName, Name"
		ApplySort()
	End Sub

End Class
