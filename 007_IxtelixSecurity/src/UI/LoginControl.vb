' A Windows Forms user control that finds the CES file through the registry on load. It shows a
' file-selection group when the file is missing or has no Security profiles, and the login group
' otherwise. A login checks that name, profile and password are filled in, then calls
' LoginWithCurrentProfile on the Security object. It stores the result together with the name,
' password and profile, and raises one of three events. Security has to be assigned before a
' login, and before a load that finds profiles, because both paths read it. A successful file
' selection runs the load routine again.
Imports System.ComponentModel
Imports System.Windows.Forms

Imports Ixtelix
Imports Ixtelix.Ces.Api

Namespace UI
  Public Class LoginControl

    Public Sub New()

      ' Dieser Aufruf ist für den Designer erforderlich.
      InitializeComponent()

      ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
      Me.ControlLoginGroup1.ErrorMessage = ""
      ' Both message labels start empty so no error is shown before the first attempt.
      Me.ControlLoginGroup1.LicenseErrorMsg = ""
    End Sub

    Private Sub LoginControl_Load(sender As Object, e As EventArgs) Handles Me.Load

      ' Returning here keeps registry and file access out of design time.
      If Me.DesignMode Then
        Return
      End If

      Dim cesPath As String = CesFile.GetCesPathFromRegistry()
      If Not String.IsNullOrWhiteSpace(cesPath) AndAlso IO.File.Exists(cesPath) Then
        ' _cesFile stays Nothing when the registry gives no path or the file does not exist, which
        ' leads to the file-selection group below.
        _cesFile = New CesFile(cesPath)
      End If
      Me.ControlCesFileGroup1.Visible = False
      If _cesFile Is Nothing Then

        Me.ControlCesFileGroup1.Visible = True
        Me.ControlLoginGroup1.Visible = False
        Me.ControlCesFileGroup1.BringToFront()
        Me.Update()
        Return
      End If

      ' A file without Security profiles is handled like a missing file: the else branch shows the
      ' file-selection group instead.
      If _cesFile.ProfilesByProduct(Products.Security).Count > 0 Then

        Me.ControlLoginGroup1.Visible = True
        Me.Update()
        Me.ControlLoginGroup1.Profiles = _cesFile.ProfilesByProduct(Products.Security)
        ' Preselection order: the last used profile for the product, else the product's default
        ' profile, else nothing is selected and the profile list gets focus.
        Dim profileName As String = CesFile.LastUsedProfile(Me.Security.Product)
        If Not String.IsNullOrWhiteSpace(profileName) Then

          Me.ControlLoginGroup1.SelectedProfile = _cesFile.Profiles.Item(profileName)
          _loggedProfile = profileName
        Else

          Dim profile As CesProfile = _cesFile.DefaultProfile(Me.Security.Product)
          If profile IsNot Nothing Then

            Me.ControlLoginGroup1.SelectedProfile = profile
            _loggedProfile = profile.Name
          Else

            Me.ControlLoginGroup1.Focus()
            Me.ControlLoginGroup1.FocusProfiles()
          End If
        End If

        ' Or evaluates both sides, so values are restored only when both name and password are
        ' non-empty. This happens, for example, when the load reruns after an earlier successful
        ' login in this control.
        If Not (String.IsNullOrEmpty(_loggedName) Or String.IsNullOrEmpty(_loggedPassword)) Then

          Me.ControlLoginGroup1.UserName = _loggedName
          Me.ControlLoginGroup1.Password = _loggedPassword
          Me.ControlLoginGroup1.SelectedProfile = _cesFile.Profiles.Item(_loggedProfile)
        End If
      Else

        Me.ControlCesFileGroup1.Visible = True
        Me.ControlLoginGroup1.Visible = False
        Me.ControlCesFileGroup1.BringToFront()
        Me.Update()
      End If
    End Sub

#Region "Cancel"

    Private Sub ControlLoginGroup1_Cancel(sender As Object, e As EventArgs) Handles ControlLoginGroup1.Cancel

      Me.ControlLoginGroup1.ErrorMessage = ""

      _isLogged = False
      _loggedName = ""
      _loggedPassword = ""
      _loggedProfile = ""
      ' Cancel returns every output to its initial value, including state 3.
      _loginState = 3

      OnLoggingCancelled()
    End Sub
#End Region

#Region "Login"

    Private Sub ControlLoginGroup1_Login(sender As Object, e As EventArgs) Handles ControlLoginGroup1.Login

      ' The group is disabled while the check runs; Finally re-enables it and restores the cursor,
      ' even when LoginWithCurrentProfile throws.
      Cursor = Cursors.WaitCursor
      Me.ControlLoginGroup1.Enabled = False
      Try

        Me.ControlLoginGroup1.ErrorMessage = ""
        ' The checks run in the order name, profile, password. Each failure raises
        ' LoggingUnsuccessfull without calling LoginWithCurrentProfile, and _loginState keeps its previous value.
        If String.IsNullOrWhiteSpace(Me.ControlLoginGroup1.UserName) Then

          Me.ControlLoginGroup1.ErrorMessage = GlobalStrings.LoginControl_NameNotSetMsg
          Me.ControlLoginGroup1.Enabled = True
          Me.ControlLoginGroup1.Focus()
          Me.ControlLoginGroup1.FocusUserName()
          OnLoggingUnsuccessfull()
          Return
        End If
        If Me.ControlLoginGroup1.SelectedProfile Is Nothing Then

          Me.ControlLoginGroup1.ErrorMessage = GlobalStrings.LoginControl_ProfileNotSetMsg
          Me.ControlLoginGroup1.Enabled = True
          Me.ControlLoginGroup1.Focus()
          Me.ControlLoginGroup1.FocusProfiles()
          OnLoggingUnsuccessfull()
          Return
        End If
        If String.IsNullOrWhiteSpace(Me.ControlLoginGroup1.Password) Then

          ' An empty password gets the same message as rejected credentials.
          Me.ControlLoginGroup1.ErrorMessage = GlobalStrings.LoginControl_LoginFailedMsg
          Me.ControlLoginGroup1.Enabled = True
          Me.ControlLoginGroup1.Focus()
          Me.ControlLoginGroup1.FocusPassword()
          OnLoggingUnsuccessfull()
          Return
        End If

        ' The chosen profile is set on Security before LoginWithCurrentProfile, so the credentials are checked
        ' against that profile.
        _security.ProfileName = Me.ControlLoginGroup1.SelectedProfile.Name
        _loginState = _security.LoginWithCurrentProfile(Me.ControlLoginGroup1.UserName, Me.ControlLoginGroup1.Password)
        ' Any nonzero result counts as a failure; only _isLogged is reset, so name, password and
        ' profile from an earlier success stay as they were.
        If _loginState = 0 Then

          _isLogged = True
          _loggedName = Me.ControlLoginGroup1.UserName
          _loggedPassword = Me.ControlLoginGroup1.Password
          _loggedProfile = Me.ControlLoginGroup1.SelectedProfile.Name
          OnLoggingSuccessfull()
        Else

          _isLogged = False
          Me.ControlLoginGroup1.ErrorMessage = GlobalStrings.LoginControl_LoginFailedMsg
          Me.ControlLoginGroup1.Focus()
          OnLoggingUnsuccessfull()
        End If
      Catch ex As Exception

        ' The exception goes on to the caller, and the Finally block still runs first.
        Throw
      Finally

        Me.ControlLoginGroup1.Enabled = True
        Cursor = Cursors.Default
      End Try
    End Sub
#End Region

#Region "CesFile"

    Private Sub ControlCesFileGroup1_Successfull(sender As Object, e As EventArgs) Handles ControlCesFileGroup1.Successfull

      ' Rerunning the whole load reads the newly chosen file from the registry so the login group
      ' can appear.
      LoginControl_Load(Me, e)
    End Sub
#End Region

#Region "Properties"

#Region "Output"

    ''' <summary>
    ''' Hidden from the designer and never serialized, so it has to be assigned in code.
    ''' </summary>
    <Browsable(False)>
    <Bindable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Security As Security
      Get
        Return _security
      End Get
      Set(value As Security)
        _security = value
      End Set
    End Property

    <Browsable(False)>
    <Localizable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsLogged As Boolean
      Get
        Return _isLogged
      End Get
    End Property

    <Browsable(False)>
    <Localizable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LoggedName As String
      Get
        Return _loggedName
      End Get
    End Property

    <Browsable(False)>
    <Localizable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LoggedPassword As String
      Get
        ' Holds the entered password as a plain string after a success until Cancel clears it.
        Return _loggedPassword
      End Get
    End Property

    <Browsable(False)>
    <Localizable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LoggedProfile As String
      Get
        Return _loggedProfile
      End Get
    End Property

    <Browsable(False)>
    <Localizable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LoginState As Integer
      Get
        ' 3 until an attempt reaches LoginWithCurrentProfile and after a cancel. After that it holds LoginWithCurrentProfile's
        ' return value, where 0 means success.
        Return _loginState
      End Get
    End Property
#End Region

#Region "Input"

    <Browsable(True)>
    <DefaultValue("OBOLUS - Login")>
    <Localizable(True)>
    Public Property Title As String
      Get
        Return Me.lblTitle.Text
      End Get
      Set(value As String)

        Me.lblTitle.Text = value
      End Set
    End Property
#End Region

#End Region

#Region "Member"

    Private _cesFile As CesFile = Nothing
    Private _isLogged As Boolean = False
    Private _loggedName As String = ""
    Private _loggedPassword As String = ""
    Private _loggedProfile As String = ""
    Private _loginState As Integer = 3
    Private _security As Security

#Region "Events"

    ''' <summary>
    ''' LoggingUnsuccessfull is raised both for missing input and for a rejected login.
    ''' </summary>
    Public Event LoggingSuccessfull As EventHandler
    Public Event LoggingUnsuccessfull As EventHandler
    Public Event LoggingCancelled As EventHandler

    Protected Sub OnLoggingSuccessfull()

      RaiseEvent LoggingSuccessfull(Me, EventArgs.Empty)
    End Sub

    Protected Sub OnLoggingUnsuccessfull()

      RaiseEvent LoggingUnsuccessfull(Me, EventArgs.Empty)
    End Sub

    Protected Sub OnLoggingCancelled()

      RaiseEvent LoggingCancelled(Me, EventArgs.Empty)
    End Sub
#End Region

#End Region

  End Class
End Namespace
