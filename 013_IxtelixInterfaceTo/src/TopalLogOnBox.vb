' A login user control connects to a Topal data server through a TopalServerAPI.Manager, using the
' server, user and password text boxes, and then lets the user pick a client and a fiscal year
' from two combo boxes. cmdConnect_Click creates the manager when needed, makes up to three login
' attempts, loads the clients and fills the client list. Selecting a client makes it the manager's
' global client and refills the fiscal years; selecting a year stores its ID in BusinessYear. The
' manager and the connected flag are shared state, which LogOff and the Disconnect branch reset.
' Shared functions add and remove COM control registry entries.
Imports System.ComponentModel
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Text
Imports TopalClient
Imports TopalTypes
Imports TopalServerAPI


''' <SUMMARY>
''' Die UserControl Topallogin kann dazu verwendet werden, eine Verbindung zwischen Clients und dem
''' Topaldatenserver herzustellen. Hierzu geben Sie Login name und Passwort an. Sie können einem
''' Client oder Mandanten ein Geschäftsjahr zuweisen.
''' </SUMMARY>
<ComVisible(False), Guid("2353A937-6B9C-4360-8278-F75EDEA193AC")>
Public Interface ITopalLogOnBox

#Region "Eigenschaften "

    <Description("Gibt den angegebenen Benutzernamen zurück oder setzt diesen.")>
    Property UserName() As String

    <Description("Gibt das angegebene Passwort zurück oder setzt dieses.")>
    Property Password() As String

    <Description("Gibt die angegebene IP-Adresse zurück oder setzt diese.")>
    Property IP() As String

    ''' <summary>
    ''' Clientid and BusinessYear are settable numeric IDs, while ClientName and FullYear are
    ''' read-only texts the class derives from them.
    ''' </summary>
    Property Clientid As Integer

    ReadOnly Property ClientName As String

    Property BusinessYear As Integer

    ReadOnly Property FullYear As String

#End Region

#Region "Methoden "

    Sub LogOff()

#End Region

End Interface


''' <summary>
''' Although the class is marked ComVisible(False), it carries a GUID, a ProgId and
''' register/unregister functions that write control entries during COM registration.
''' </summary>
<ComVisible(False)>
<Guid("1E4E8DD5-DD32-441E-B186-09DD243DADBF")>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ITopalLogOnBox))>
<ProgId("Ixtelix.TopalLoginBox")>
Public Class TopalLogOnBox
    Implements ITopalLogOnBox

    ''' <summary>
    ''' Created in cmdConnect_Click when it is Nothing, and disposed and cleared in LogOff; the
    ''' lookup helpers return Nothing while it is Nothing or not logged in.
    ''' </summary>
    Private manager As Manager
    ''' <summary>
    ''' cmdConnect_Click switches between its login and logout branches on this flag.
    ''' </summary>
    Private connected As Boolean = False
    Private _ClientName As String
    Private _FullYear As String


#Region "Eigenschaften und Methoden zur Konfiguration via Eigenschaftsdialog"


#Region "Eigenschaften"

    ''' <summary>
    ''' UserName, Password and IP read and write the text boxes directly, so values set in code
    ''' before a click are the ones passed to Login.
    ''' </summary>
    Public Property UserName() As String Implements ITopalLogOnBox.UserName
        Get
            Return txtLogin.Text
        End Get
        Set(ByVal Value As String)
            txtLogin.Text = Value
        End Set
    End Property

    Public Property Password() As String Implements ITopalLogOnBox.Password
        Get
            Return txtPassword.Text
        End Get
        Set(ByVal Value As String)
            txtPassword.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Computed on every read. It throws ArgumentException while BusinessYear is below 1, for
    ''' example at its default of 0, and InvalidOperationException when not logged in or when the
    ''' client or year is not found.
    ''' </summary>
    Public ReadOnly Property FullYear() As String Implements ITopalLogOnBox.FullYear
        Get
            Return GetFullYear(_BusinessYear)
        End Get
    End Property

    Public Property IP() As String Implements ITopalLogOnBox.IP
        Get
            Return txtIP.Text
        End Get
        Set(ByVal Value As String)
            txtIP.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Auto-property whose backing field _Clientid is read by ClientName and GetFullYear;
    ''' cboClients_SelectedIndexChanged sets it.
    ''' </summary>
    Public Property Clientid() As Integer Implements ITopalLogOnBox.Clientid

    ''' <summary>
    ''' Returns Nothing when not logged in or when no client has the stored ID.
    ''' </summary>
    Public ReadOnly Property ClientName() As String Implements ITopalLogOnBox.ClientName
        Get
            Return GetClientname(_Clientid)
        End Get
    End Property

    ''' <summary>
    ''' Auto-property whose backing field _BusinessYear is used by FullYear;
    ''' cboFiscalYears_SelectedIndexChanged sets it.
    ''' </summary>
    Public Property BusinessYear As Integer Implements ITopalLogOnBox.BusinessYear

#End Region

#Region "Methoden"
    ''' <summary>
    ''' Meldet den Topal-User ordnungsgemäß ab.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LogOff() Implements ITopalLogOnBox.LogOff
        ' A manager that exists but is not logged in is left in place, and the buttons and flags
        ' are not touched.
        If Not manager Is Nothing Then
            If (manager.IsLogined) Then
                manager.Logout()
                ' Disposing and clearing the manager makes the next connect create a fresh
                ' instance.
                manager.Dispose()
                manager = Nothing
                connected = False
                Me.cmdConnect.Text = "Connect"
                Me.cboClients.Enabled = False
                Me.cboFiscalYears.Enabled = False
            End If
        End If
    End Sub

#End Region

#End Region

#Region "Eigenschaften und Methoden, die nicht via Eigenschaftsdialog konfiguriert werden können"

    Public Sub New()
        ' Dieser Aufruf ist erforderlich für den Windows Form-Designer.
        InitializeComponent()

        ' FÜgen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

#Region "Hilfsmethoden zum Füllen der Auswahllisten und Suchen von Mandanten und Geschäftsjahren"

    ''' <summary>
    ''' Setting SelectedItem to the manager's current client raises cboClients_SelectedIndexChanged,
    ''' which sets the global client and fills the fiscal years.
    ''' </summary>
    Private Sub FillClients()
        Me.cboClients.Items.Clear()
        Dim client As IClient
        For Each client In manager.Clients
            Me.cboClients.Items.Add(client)
            If (client.ID = manager.Client.ID) Then Me.cboClients.SelectedItem = client
        Next
    End Sub

    ''' <summary>
    ''' Lists the years of manager.Client and preselects manager.FiscalYear; that selection raises
    ''' the handler that stores BusinessYear.
    ''' </summary>
    Private Sub FillFiscalYears()
        Me.cboFiscalYears.Items.Clear()
        Dim fy As IFiscalYear
        For Each fy In manager.Client.FiscalYears
            Me.cboFiscalYears.Items.Add(fy)
            If (fy.ID = manager.FiscalYear.ID) Then Me.cboFiscalYears.SelectedItem = fy
        Next
    End Sub

    Private Sub ShowMessage(ByVal message As String)
        MessageBox.Show(message)
    End Sub

    ''' <summary>
    ''' Liefert den Mandanten mit der angegebenen Nummer.</summary>
    ''' <param name="id"></param>
    ''' <returns>Die Client-Klasse des Clients, der die in id angegebene Nummer trägt
    ''' </returns>
    ''' <remarks></remarks>
    Private Function GetClient(ByVal id As Integer) As Client
        ' Linear search over manager.Clients; returns Nothing when no ID matches.
        If manager Is Nothing OrElse (manager.IsLogined = False) Then Return Nothing
        Dim c As Client
        For Each c In manager.Clients
            If (c.ID = id) Then Return c
        Next
        Return Nothing
    End Function

    Private Function GetClientname(ByVal id As Integer) As String
        If manager Is Nothing OrElse (manager.IsLogined = False) Then Return Nothing
        Dim c As Client
        For Each c In manager.Clients
            If (c.ID = id) Then Return c.Name

        Next
        Return Nothing

    End Function


    ''' <summary>
    ''' Liefert das Geschäftsjahr mit der angegebenen Nummer.</summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetYear(ByVal id As Integer) As FiscalYear
        ' Searches only the years of manager.Client, not those of the client stored in _Clientid.
        If manager Is Nothing OrElse (manager.IsLogined = False) Then Return Nothing
        Dim fiscal As FiscalYear
        For Each fiscal In manager.Client.FiscalYears
            If (fiscal.ID = id) Then Return fiscal
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Liefert den Zeitraum (Von - bis Datum) des angegebenen Geschäftsjahres.</summary>
    ''' <param name="id"></param>
    ''' <returns>Von- und Bis-Datum des Geschäftsjahres als Text.</returns>
    ''' <remarks></remarks>
    Private Function GetFullYear(ByVal id As Integer) As String
        Dim fiscal As FiscalYear
        ' The loop below compares against _BusinessYear rather than id; FullYear passes
        ' _BusinessYear as id, so the check and the search use the same value.
        If (id < 1) Then Throw New ArgumentException("Es wurde keine gültige Geschäftsjahresnummer übergeben!", "id")
        Dim client As Client = GetClient(Me._Clientid)
        If (client Is Nothing) Then Throw New InvalidOperationException("Es wurde kein Geschäftsjahr mit der angegebenen Nummer gefunden!")
        fiscal = Nothing
        Dim f As FiscalYear
        For Each f In client.FiscalYears
            If (f.ID = Me._BusinessYear) Then
                fiscal = f
                Exit For
            End If
        Next
        If (fiscal Is Nothing) Then Throw New InvalidOperationException("Es wurde kein Geschäftsjahr mit der angegebenen Nummer gefunden!")
        ' "d" gives the current culture's short date, so the result is two short dates joined by "
        ' - ".
        Return fiscal.DateFrom.ToString("d") & " - " & fiscal.DateUntil.ToString("d")
    End Function

#End Region

#Region "Event Handler"

    ''' <summary>
    ''' Übernimmt das im Control ausgewählte Geschäftsjahr bei Veränderung der Auswahl.</summary> 
    ''' <remarks></remarks>
    Private Sub cboFiscalYears_SelectedIndexChanged(ByVal sender As Object, _
                                                 ByVal e As System.EventArgs) _
    Handles cboFiscalYears.SelectedIndexChanged

        ' Items.Clear in FillFiscalYears sets the index to -1 and raises this event, so the guard
        ' skips the empty state.
        If (Me.cboFiscalYears.SelectedIndex <> -1) Then
            Dim fiscal As FiscalYear = TryCast(Me.cboFiscalYears.SelectedItem, FiscalYear)
            Me.BusinessYear = fiscal.ID
        End If
    End Sub

    Private Sub cmdConnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles cmdConnect.Click
        If manager Is Nothing Then
            manager = New TopalServerAPI.Manager
        End If
        ' An existing manager that is already logged in sends this click into the disconnect
        ' branch.
        If manager.IsLogined Then connected = True
        Dim message As String = ""
        Dim i As Integer = 0
        If (Not connected) Then
            Try
                ' Trace: the first attempt sets i to 1; each failure below retries while i is at
                ' most 2, so after three failed attempts i is 3 and the last server message is
                ' thrown.
                connected = manager.Login(Me.IP, Me.UserName, Me.Password, message)
                i += 1
                Do While (Not connected)
                    If (i > 2) Then Throw New InvalidOperationException(message)
                    ' LogOff acts only on a logged-in manager, so after a failed login it normally
                    ' changes nothing.
                    LogOff()
                    connected = manager.Login(Me.IP, Me.UserName, Me.Password, message)
                    i += 1
                Loop
            Catch exIO As InvalidOperationException
                ' A failed login only shows the message; the lists stay disabled and the button
                ' keeps its text.
                MessageBox.Show(exIO.Message, "Log on failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            Catch ex As Exception
                ' Any other exception is rethrown unchanged to the caller.
                Throw
            End Try
            Me.cmdConnect.Text = "Disconnect"
            Me.cboClients.Enabled = True
            Me.cboFiscalYears.Enabled = True
            ' Clients are loaded into the manager before FillClients reads manager.Clients.
            Me.manager.LoadGlobalClients()
            Me.FillClients()
        Else
            Me.cmdConnect.Text = "Connect"
            Me.cboClients.Enabled = False
            Me.cboFiscalYears.Enabled = False
            ' Unlike LogOff, this branch keeps the manager instance and only logs out.
            Me.manager.Logout()
            Me.connected = False
        End If
    End Sub

    Private Sub TopalLogOnBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles MyBase.Load
        ' Both lists stay disabled until a login succeeds.
        Me.cboClients.Enabled = False
        Me.cboFiscalYears.Enabled = False
    End Sub

    Private Sub cboClients_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboClients.SelectedIndexChanged
        If (Me.cboClients.SelectedIndex <> -1) Then
            Dim client As Client = TryCast(Me.cboClients.SelectedItem, Client)
            ' The global client must be set first, because FillFiscalYears reads manager.Client.
            Me.manager.SetGlobalClient(client)
            Me.Clientid = client.ID
            FillFiscalYears()
        End If
    End Sub
#End Region

#End Region

#Region "Registration"

    <ComRegisterFunction()> _
    Public Shared Sub RegisterClass(ByVal key As String)
        ' Strip off HKEY_CLASSES_ROOT\ from the passed key as 
        '  you don't need it 
        Dim sb As New StringBuilder(key) 'HKEY_CLASSES_ROOT\MyUserControl.UserControl1
        ' Registry.ClassesRoot.OpenSubKey expects a path relative to the hive, so the root prefix
        ' is removed.
        sb.Replace("HKEY_CLASSES_ROOT\", "")
        'Open the key And write to the registry
        '  adding "Control" value to the HKCR\MyUserControl.UserControl1 key
        Dim RegKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(sb.ToString, True)
        ' The empty Control subkey marks the registered class as an ActiveX control.
        RegKey.CreateSubKey("Control").Close()

        'Add the CodeBase named value to the HKCR\MyUserControl.UserControl1\InprocServer32 key
        '  Using the location retrieved by the executing assembly
        Dim RegKeyInProc As RegistryKey = RegKey.OpenSubKey("InprocServer32", True)
        ' CodeBase lets COM find the assembly at its file location when it is not in a shared
        ' assembly store.
        RegKeyInProc.SetValue("CodeBase", System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
        RegKeyInProc.Close()
        RegKey.Close()
    End Sub


    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterClass(ByVal key As String)

        '  Strip off HKEY_CLASSES_ROOT\ from the passed key as 
        '  you don't need it 
        Dim sb As New StringBuilder(key)
        sb.Replace("HKEY_CLASSES_ROOT\", "")
        'Open the key and remove the "Control" key
        Dim RegKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(sb.ToString, True)
        ' Passing False makes the removal of an absent subkey a no-op instead of an exception.
        RegKey.DeleteSubKey("Control", False)

        Dim RegKeyInProc As RegistryKey = RegKey.OpenSubKey("InprocServer32", True)
        ' DeleteValue with False likewise ignores a missing CodeBase value.
        RegKeyInProc.DeleteValue("CodeBase", False)
        RegKeyInProc.Close()
        RegKey.Close()
    End Sub
#End Region
End Class
