Namespace UI
''' <summary>
''' Una ventana de identificación Ixtelix.
''' </summary>
Friend Class FormLoginWindow

    ''' <summary>
    ''' Crea una nueva ventana de identificación de Ixtelix.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Atributos de identificación almacenados en el control
    ''' </summary>
    Public Property Security() As Security
        Get
            ' The form stores no login state of its own. Every property here passes straight
            ' through to LoginControl.
            Return (Me.LoginControl.Security)
        End Get
        Set(value As Security)
            Me.LoginControl.Security = value
        End Set
    End Property

    ''' <summary>
    ''' Indica si existe o no un usuario identificado en el control.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Localizable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsLogged() As Boolean
        Get
            ' This is read from the control on each call, so it always reflects the latest
            ' attempt.
            Return (Me.LoginControl.IsLogged)
        End Get
    End Property

    ''' <summary>
    ''' Devuelve el nombre del usuario identificado en el control.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Localizable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LoggedName() As String
        Get
            Return (Me.LoginControl.LoggedName)
        End Get
    End Property

    ''' <summary>
    ''' Devuelve el password del usuario identificado en el control.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Localizable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LoggedPassword() As String
        Get
            Return Me.LoginControl.LoggedPassword
        End Get
    End Property

    ''' <summary>
    ''' Devuelve el perfil actual utilizado para la identificación del usuario.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Localizable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LoggedProfile() As String
        Get
            Return Me.LoginControl.LoggedProfile
        End Get
    End Property

    ''' <summary>
    ''' Devuelve el estado actual de la identificación.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Localizable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LoginState() As Integer
        Get
            ' The meaning of each state value is defined by LoginControl.
            Return Me.LoginControl.LoginState
        End Get
    End Property

    ''' <summary>
    ''' Evento que se genera al cancelar el login de usuario.
    ''' </summary>
    ''' <param name="sender">Objeto que llama el evento.</param>
    ''' <param name="e">Argumentos del evento.</param>
    Private Sub LoginControl_LoggingCancelled(sender As Object, e As EventArgs) Handles LoginControl.LoggingCancelled
        ' DialogResult is set before Close so that a caller of ShowDialog receives Cancel. Close
        ' also ends the window when it is shown modeless.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Evento que se genera al ser exitoso el login del usuario.
    ''' </summary>
    ''' <param name="sender">Objeto que llama el evento.</param>
    ''' <param name="e">Argumentos del evento.</param>
    Private Sub LoginControl_LoggingSuccessfull(sender As Object, e As EventArgs) Handles LoginControl.LoggingSuccessfull
        ' OK is set before Close, so callers can test the dialog result and then read the logged
        ' values.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Evento que se genera al no ser exitoso el login del usuario.
    ''' </summary>
    ''' <param name="sender">Objeto que llama el evento.</param>
    ''' <param name="e">Argumentos del evento.</param>
    Private Sub LoginControl_LoggingUnsuccessfull(sender As Object, e As EventArgs) Handles LoginControl.LoggingUnsuccessfull
        ' The window is not closed here. Resetting to None keeps a modal dialog open for another
        ' attempt.
        Me.DialogResult = Windows.Forms.DialogResult.None
    End Sub

End Class
End Namespace
