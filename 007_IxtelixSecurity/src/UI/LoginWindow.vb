' A COM-attributed wrapper that shows FormLoginWindow as a modal dialog and copies its login
' results back. The constructor requires a product and a Security object. ShowDialog hands
' Security to the form, blocks until the form closes, mirrors the form's state, name, password and
' profile into its own fields, and returns the form's login state. Until ShowDialog returns, the
' outputs keep their initial values: not logged in, empty strings and state 3.
Imports System.Runtime.InteropServices

Imports Ixtelix.Ces.Api

Namespace UI
  <ComVisible(False)>
  <ClassInterface(ClassInterfaceType.None)>
  <ComDefaultInterface(GetType(ILoginWindow))>
  <ProgId("Obolus.LoginWindow")>
  <Guid("EC9CA083-340B-4FF2-8E6E-D5850345A726")>
  Friend Class LoginWindow
    Implements ILoginWindow

    Public Sub New(product As Products, security As Security)

      ' For an enum, Nothing means the zero value, so a product whose value is 0 is rejected.
      If product = Nothing Then

        Throw New ArgumentException("Es muss ein Produkt angegeben werden.", NameOf(product))
      End If
      If security Is Nothing Then

        Throw New ArgumentException("Objekt muss instanziert sein.", NameOf(security))
      End If

      _product = product
      _security = security
    End Sub

#Region "Member"

    Private _security As Security

    Private _product As Products

    Private _isLogged As Boolean = False

    Private _loggedName As String = ""

    Private _loggedPassword As String = ""

    Private _loggedProfile As String = ""

    Private _loginState As Integer = 3
#End Region

    Public ReadOnly Property Security As Security Implements ILoginWindow.Security
      Get
        Return _security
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

    Public ReadOnly Property LoginState As Integer
      Get
        Return _loginState
      End Get
    End Property

    Public Function ShowDialog() As Integer Implements ILoginWindow.ShowDialog

      If Me.Security Is Nothing Then
        Throw New InvalidOperationException("Security Property is not set.")
      End If

      Dim state As Integer = 3

      Using form As New FormLoginWindow

        form.Security = Me.Security
        form.ShowDialog()
        ' All values are read after the modal dialog has closed and before Using disposes the
        ' form.
        state = form.LoginState
        _isLogged = form.IsLogged
        _loggedName = form.LoggedName
        _loggedPassword = form.LoggedPassword
        _loggedProfile = form.LoggedProfile
        _loginState = form.LoginState
      End Using

      Return state
    End Function
  End Class
End Namespace
