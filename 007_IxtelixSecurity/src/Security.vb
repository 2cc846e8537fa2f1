Imports Ixtelix.Ces.Api
Imports System.ComponentModel
Imports System.Data.Odbc
Imports System.Runtime.InteropServices
Imports System.Text.Crypting
Imports Ixtelix.Security.UI
Imports System.IO
Imports System.Windows.Forms
Imports Ixtelix.Security.Dal
Imports Ixtelix.Data


'-------------------------------------------------------------------------------
'Sichert die Anwendungen ab.
'-------------------------------------------------------------------------------
<ComVisible(False)>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISecurity))>
<ProgId("Ixtelix.Security")>
<Guid("C3FE05BF-F1EB-4579-BD64-5D1045C84B2D")>
Public Class Security
    Implements ISecurity, INotifyPropertyChanged, IDisposable


#Region " Class Vars "
    ''' <summary>
    ''' Written only by OnPropertyChanged when the profile changes; ConnectionString reports ""
    ''' while it is still Nothing.
    ''' </summary>
    Private connString As String
    Private _profileName As String
    ''' <summary>
    ''' Cache for GetDefaultProfileName; once it holds a non-blank value, the profile file is not
    ''' read again.
    ''' </summary>
    Private _defaultProfileName As String
    Private _product As Products
    Private _lastLoginRegPath As String
    Private isUseSageSecurityChecked As Boolean = False
    Private _useSageSecurity As Boolean
    Private isDemoChecked As Boolean = False
    Private _isDemo As Boolean
    ''' <summary>
    ''' Minutes a login stored in the registry stays valid; with 0 or a negative value, a stored
    ''' login never counts as logged in.
    ''' </summary>
    Private _loginTimeout As Integer = 0
    ''' <summary>
    ''' Login state written by LoginCore, ReadLoginFromRegistry and DisplayLoginBox, and reset by
    ''' Logout.
    ''' </summary>
    Private _isLogged As Boolean = False
    Private _loggedName As String = ""
    Private _loggedPassword As String = ""
    Private _loggedProfile As String = ""

    ''' <summary>
    ''' Created on demand by Users, and disposed and dropped by ResetCollections whenever the
    ''' profile changes.
    ''' </summary>
    Private _users As Users

#End Region
    ''' <summary>
    ''' The private parameterless constructor forces every instance to be bound to a product.
    ''' </summary>
    Private Sub New()
    End Sub
    Public Sub New(ByVal product As Products)
        MyBase.New()
        If product = Products.None Then Throw New ArgumentException("Es muss ein Produkt angegeben werden.", "product")
        _product = product
    End Sub

#Region " Db Properties "
    <Description("Gibt den aktuellen ConnectionString zur Datenbank zurück.")>
    Public ReadOnly Property ConnectionString() As String Implements ISecurity.ConnectionString
        Get
            If connString Is Nothing Then
                Return ""
            Else
                Return connString
            End If
        End Get
    End Property

    <Description("Gibt das aktuelle Profil zurück oder setzt dieses.")>
    Public Property ProfileName() As String Implements ISecurity.ProfileName
        Get
            If _profileName Is Nothing Then Return ""
            Return _profileName
        End Get
        Set(value As String)
            ' VB's string <> treats Nothing and "" as equal, so switching between them raises no
            ' change and leaves the connection as it was.
            If _profileName <> value Then
                _profileName = value
                OnPropertyChanged("ProfileName")
            End If
        End Set
    End Property

    <DefaultValue(0)>
    Public Property LoginTimeout As Integer
        Get
            Return _loginTimeout
        End Get
        Set(value As Integer)
            _loginTimeout = value
        End Set
    End Property

    Public ReadOnly Property ExecutableApp As String Implements ISecurity.ExecutableApp
        Get
            Return Path.GetFileName(Application.ExecutablePath)
        End Get
    End Property

    Public ReadOnly Property Product As Products Implements ISecurity.Product
        Get
            Return _product
        End Get
    End Property

    Public ReadOnly Property IsLogged As Boolean
        Get
            Return _isLogged
        End Get
    End Property

    Public ReadOnly Property LoggedName As String
        Get
            Return _loggedName
        End Get
    End Property

    Public ReadOnly Property LoggedPassword As String
        Get
            Return _loggedPassword
        End Get
    End Property

    Public ReadOnly Property LoggedProfile As String
        Get
            Return _loggedProfile
        End Get
    End Property

    Public ReadOnly Property Users As Users Implements ISecurity.Users
        Get
            If _users Is Nothing Then
                _users = New Users(Me)
            End If
            Return _users
        End Get
    End Property

    Private ReadOnly Property LastLoginRegPath As String
        Get
            ' Each product has its own key under HKEY_CURRENT_USER, used by the Save, Read and
            ' Delete registry helpers.
            Select Case Product
                Case Products.AnlagenAdmin
                    Return "Software\IXTELIX\Anlage\LastLogin"
                Case Products.ObolusAdmin
                    Return "Software\IXTELIX\Obolus\LastLogin"
                Case Products.DbExport
                    Return "Software\IXTELIX\DBInterface\LastLogin"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Returns 0 on success, 1 when the database cannot be opened, 2 for an unknown user, and 3 for
    ''' a wrong password; when the dialog is shown, its DialogResult is returned instead.
    ''' </summary>
    Public Function Login(Optional userName As String = "", Optional password As String = "", Optional profileName As String = "") As Integer Implements ISecurity.Login
        ' For an enum, Nothing is the zero value, so this rejects a Product equal to zero.
        If Product = Nothing Then Throw New InvalidOperationException("Es wurde keine Produktnummer gesetzt.")

        ' With neither user nor profile given, a login stored in the registry is tried first, and
        ' its success returns 0 at once.
        If String.IsNullOrWhiteSpace(userName) And String.IsNullOrWhiteSpace(profileName) Then
            If LoginWithValuesFromRegistry() = 0 Then Return 0 'Wenn nicht eingeloggt wurde, soll auch eine ev. vorhergehende Logeintragung rückgängig gemacht werden (IsLogged = false)
        End If

        ' This is the same condition as above, so reaching it means the registry attempt failed.
        ' For example, Login() with LoginTimeout 0: ReadLoginFromRegistry sets IsLogged False,
        ' Logout runs, 3 comes back, and the dialog is shown.
        If String.IsNullOrWhiteSpace(userName) And String.IsNullOrWhiteSpace(profileName) Then
            Return DisplayLoginBox() 'Auf unklarem Zustand hat der User die Möglichkeit das Anmeldefenster aufzurufen
        End If

        ' At least a user or a profile was given, but LoginCore throws ArgumentException unless
        ' both are non-blank.
        Return LoginCore(Product, userName, password, profileName)
    End Function

    Friend Function LoginWithCurrentProfile(userName As String, password As String) As Integer
        ' Reuses the current ProfileName; since LoginCore assigns the same value again, the
        ' connection is not rebuilt.
        Return LoginCore(Product, userName, password, ProfileName)
    End Function

    Public Sub Logout() Implements ISecurity.Logout
        ' Clears the in-memory state and deletes the registry key, so the next parameterless Login
        ' cannot reuse the stored login.
        _isLogged = False
        _loggedName = ""
        _loggedPassword = ""
        _loggedProfile = ""
        DeleteLoginFromRegistry()
    End Sub

    Private Function LoginCore(ByVal product As Products, ByVal userName As String, ByVal password As String, ByVal profileName As String) As Integer
        If product = Nothing Then Throw New InvalidOperationException("Es wurde keine Produktnummer gesetzt.")
        If profileName Is Nothing OrElse String.IsNullOrWhiteSpace(profileName) Then Throw New ArgumentException("Missing Profile name!", "profileName")
        If userName Is Nothing OrElse String.IsNullOrWhiteSpace(userName) Then Throw New ArgumentException("Missing User name!", "userName")

        ' The attempted values are stored before any check, so after a failure the Logged
        ' properties still hold them while IsLogged is False.
        _loggedName = userName
        _loggedPassword = password
        _loggedProfile = profileName

        ' Assigning the property rather than the field runs OnPropertyChanged, which rebuilds the
        ' connection string and drops Users, so the probe and the user lookup below work on the
        ' chosen profile.
        Me.ProfileName = profileName

        'Testen, ob Datenbankverbindung korrekt funktioniert
        Dim connection As New OdbcConnection(Me.ConnectionString)
        Try
            connection.Open() 'Versuche eine Datenbankverbindung zu Öffnen
        Catch ex As OdbcException
            _isLogged = False
            Return 1
        Finally
            If connection.State = ConnectionState.Open Then
                connection.Close()
            End If
        End Try

        ' Users rebuilds the collection here if a profile change has just dropped it.
        Dim user As User = Users.FindByUserName(userName)
        If user Is Nothing Then
            _isLogged = False
            Return 2
        End If

        ' The comparison is ordinal, so it is case-sensitive and culture-independent.
        If String.Equals(user.Password, password, StringComparison.Ordinal) Then
            ' Storing the login writes the current time, which ReadLoginFromRegistry later checks
            ' against LoginTimeout.
            SaveLoginInRegistry()
            user.LastLogOn = DateTime.Now
            Users.Save()
            _isLogged = True
            Return 0
        Else
            ' A wrong password also removes any stored login, so the registry cannot offer it
            ' again.
            DeleteLoginFromRegistry()
            _isLogged = False
            Return 3
        End If
    End Function

    Private Function LoginWithValuesFromRegistry() As Integer
        If Product = Nothing Then Throw New InvalidOperationException("Es wurde keine Produktnummer gesetzt.")

        ReadLoginFromRegistry()
        ' A stored login is reused only when it is still within the timeout and has a non-blank
        ' name and password; it is then checked against the database again through LoginCore,
        ' which throws if the stored profile is blank.
        If IsLogged AndAlso Not String.IsNullOrWhiteSpace(LoggedName) AndAlso Not String.IsNullOrWhiteSpace(LoggedPassword) Then
            Return LoginCore(Product, LoggedName, LoggedPassword, LoggedProfile)
        Else
            ' Clears state and the registry key, then returns 3 so that Login falls back to the
            ' dialog.
            Logout()
            Return 3
        End If
    End Function

    Private Function DisplayLoginBox() As Integer
        If Product = Nothing Then Throw New InvalidOperationException("Es wurde keine Produktnummer gesetzt.")

        Dim form As New LoginWindow(Product, Me)

        Dim res = form.ShowDialog

        ' The dialog's outcome replaces the current login state whatever button closed it.
        _isLogged = form.IsLogged
        _loggedName = form.LoggedName
        _loggedPassword = form.LoggedPassword
        _loggedProfile = form.LoggedProfile

        ' DialogResult is returned as its integer value: OK is 1 and Cancel is 2, the same numbers
        ' LoginCore uses for a connection failure and an unknown user.
        Return res

    End Function

    Private Sub SaveLoginInRegistry()
        If Product = Nothing Then Throw New InvalidOperationException("Es wurde keine Produktnummer gesetzt.")

        ' Name and password pass through Encode while the profile is stored as plain text;
        ' ReadLoginFromRegistry applies Decode to the first two only.
        Dim encName = Encode(_loggedName)
        Dim encPassword = Encode(_loggedPassword)
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\" & LastLoginRegPath, "UserName", encName, Microsoft.Win32.RegistryValueKind.String)
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\" & LastLoginRegPath, "Password", encPassword, Microsoft.Win32.RegistryValueKind.String)
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\" & LastLoginRegPath, "Profile", _loggedProfile, Microsoft.Win32.RegistryValueKind.String)
        ' ToBinary keeps the DateTime kind; the value is stored as a QWord and read back with
        ' Date.FromBinary.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\" & LastLoginRegPath, "LoginTime", DateTime.Now.ToBinary, Microsoft.Win32.RegistryValueKind.QWord)
    End Sub

    Private Sub ReadLoginFromRegistry()
        If Product = Nothing Then Throw New InvalidOperationException("Es wurde keine Produktnummer gesetzt.")
        ' A missing key yields Nothing and leads to IsLogged False.
        Using regKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(LastLoginRegPath)
            If regKey IsNot Nothing Then
                'Benutzername lesen
                Dim encName = regKey.GetValue("UserName", Nothing)
                ' A missing UserName keeps the previous _loggedName, while a missing Password or
                ' Profile falls back to "", so those fields become Decode("") and "".
                If Not (encName Is Nothing Or DBNull.Value.Equals(encName)) Then
                    _loggedName = Decode(encName.ToString)
                End If
                'Passwort lesen
                Dim encPassword = regKey.GetValue("Password", "")
                If Not (encPassword Is Nothing Or DBNull.Value.Equals(encPassword)) Then
                    _loggedPassword = Decode(encPassword.ToString)
                End If
                'Profilname lesen
                Dim encProfile = regKey.GetValue("Profile", "")
                If Not (encProfile Is Nothing Or DBNull.Value.Equals(encProfile)) Then
                    _loggedProfile = encProfile.ToString
                End If
                'Anmeldezeitpunkt lesen
                Dim encLoginTime = regKey.GetValue("LoginTime", Nothing)
                ' Without a stored LoginTime this stays DateTime.MinValue, so any positive timeout
                ' check fails.
                Dim _loginTime As DateTime
                If Not (encLoginTime Is Nothing Or DBNull.Value.Equals(encLoginTime)) Then
                    _loginTime = Date.FromBinary(CLng(encLoginTime))
                End If

                ' Example: LoginTimeout 30 with a stored time of 10:00 gives 10:30; at 10:20 that
                ' is >= now, so the user counts as logged in, and at 10:31 not.
                If (LoginTimeout > 0) Then
                    If _loginTime.AddMinutes(LoginTimeout) >= Date.Now() Then
                        _isLogged = True
                        Exit Sub
                    End If
                End If
                _isLogged = False
            Else
                _isLogged = False
            End If
        End Using
    End Sub

    Private Sub DeleteLoginFromRegistry()
        If Product = Nothing Then Throw New InvalidOperationException("Es wirde keine Produktnummer gesetzt.")

        ' Passing False means a missing key raises no exception.
        My.Computer.Registry.CurrentUser.DeleteSubKey(LastLoginRegPath, False)
    End Sub

    Private Function GetDefaultProfileName() As String
        'Ev. gecachten Profilnamen ausgeben
        If _defaultProfileName IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_defaultProfileName) Then Return _defaultProfileName
        ' The cache is checked before the product check, so a cached name is returned even without
        ' one.
        If Product = Nothing Then Throw New InvalidOperationException("Es wurde keine Produktnummer gesetzt.")

        Dim cesFile = New CesFile(Ixtelix.Ces.Api.CesFile.GetCesPathFromRegistry)
        ' A name is taken only when the product has profiles and a default profile exists;
        ' otherwise the result stays Nothing.
        If cesFile.ProfilesByProduct(Product).Count > 0 Then
            Dim profile = cesFile.DefaultProfile(Product)
            If Not profile Is Nothing Then _defaultProfileName = profile.Name
        End If
        Return _defaultProfileName
    End Function

    Private Sub ResetCollections()
        ' Disposes the current user collection before dropping it, so the next Users access builds
        ' a fresh one.
        If Not _users Is Nothing Then
            _users.Dispose()
        End If
        _users = Nothing
    End Sub

#Region " INotifyPropertyChanged Implementation "
    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        Select Case propertyName
            Case "ProfileName"
                ' The connection for the new profile is pushed into the shared UserControlDs
                ' singleton, so every Security instance that changes its profile redirects that
                ' one shared data set.
                Dim connectionInfo = New ConnectionInfo With {.ProfileName = Me.ProfileName}
                UserControlDs.GetInstance.SetConnection(connectionInfo.ProviderName, connectionInfo.ConnectionString, Nothing)
                connString = connectionInfo.ConnectionString
                ' This nested call matches no Case, so it only raises PropertyChanged for
                ' ConnectionString.
                OnPropertyChanged("ConnectionString")
                ' Runs after the new connection is in place, so the collection rebuilt lazily by
                ' Users uses the new profile.
                ResetCollections()
        End Select
        ' Raised only after the internal state has been updated, so listeners read the new values.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The cleanup runs only on the first call; later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                ResetCollections()
            End If
            ' Runs even when disposing is False, so disposing the object also removes the stored
            ' login, and the next parameterless Login shows the dialog.
            DeleteLoginFromRegistry()
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) weiter oben ein.
        Me.Dispose(True)
        ' Tells the runtime there is no finalization work left for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
