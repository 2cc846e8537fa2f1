' Hosts a WPF report tree inside a WinForms user control registered for COM, so a COM host can
' browse and open reports. The host calls InitRepSrv first: it creates and configures the
' ReportServerManager, connects to the database and, only if that succeeds, sets the display
' language, which builds the tree and binds it to the manager. A click on a report in the main or
' the favourites tree stores its code and raises ReportClkt, after which the host reads RepCode.
' Changing the language tears the tree down and rebuilds it under the new culture. The remaining
' members adapt focus, validation, colour and registration to the ActiveX container.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Threading 'Globalisierung/Lokalisierung
Imports System.ComponentModel

Imports Ixtelix.Data.Core
Imports Ixtelix.ReportServer.Dal
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.ReportServer.UI
Imports Ixtelix.Core

''' <summary>
''' ComClass takes its three GUIDs from the constants declared further down, and COM clients create
''' the control by the ProgId.
''' </summary>
<ComClass(RptTreeViewCtrl.ClassId, RptTreeViewCtrl.InterfaceId, RptTreeViewCtrl.EventsId),
 ProgId("IxtelixRptSrv.RptTreeViewCtrl")>
Public Class RptTreeViewCtrl 'must be public to be exposed through COM
    'Dieser Wrapper wird als Com-Assembly registriert

#Region " ActiveX Designer generated code "
    ' Be sure to add a component CodeBase attribute to your class.
    ' For example: <ComponentCodeBase("file:///d:/public/controls/TestControl.dll")> _
    Public Shadows Event Click()
    ''' <summary>
    ''' Click and DblClick shadow the base events so they appear in the COM events interface; the
    ''' handlers near the end of the class raise them.
    ''' </summary>
    Public Shadows Event DblClick()
#End Region

    ''' <summary>
    ''' Stays Nothing until InitRptTreeView creates it and becomes Nothing again in
    ''' DestroyRptTreeView, so members that need the tree check it first.
    ''' </summary>
    Private RptTreeViewControl1 As RptTreeViewControl

    ''' <summary>
    ''' Created once by the first InitRepSrv call; later calls reconfigure the same instance.
    ''' </summary>
    Private WithEvents _repApp As ReportServerManager
    ''' <summary>
    ''' Holds the code of the last clicked report and stays Nothing until the first click.
    ''' </summary>
    Private _repCode As String

    ''' <summary>
    ''' Carries no arguments, so the host learns which report was clicked by reading RepCode.
    ''' </summary>
    Public Event ReportClkt()

    ''' <summary>
    ''' Subscribed to both trees; the code is stored before the event is raised so that RepCode is
    ''' already current inside the host's handler.
    ''' </summary>
    Protected Sub OnRptClicked(ByVal sender As Object, ByVal e As RptClickedEventArgs)
        _repCode = e.ReportCode
        RaiseEvent ReportClkt()
    End Sub

    ''' <summary>
    ''' The resolver is registered before InitializeComponent so that assembly loads triggered while
    ''' building the control already go through it; the tree itself is not built here but waits for
    ''' InitRepSrv.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Globalisierung/Lokalisierung für Assemblies, 
        'die nicht im Basisverzeichnis stehen (z.B. ComAssemblies) (eigener DLL-Resolver)
        Resolver.AddResolveEventHandler(System.Reflection.Assembly.GetExecutingAssembly())

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.OnCreateControl()
    End Sub
    Public ReadOnly Property RepCode() As String
        Get
            Return _repCode
        End Get
    End Property

    ''' <summary>
    ''' The provider is parsed case-insensitively, so "SQL" and "sql" both work; an empty langCode
    ''' falls back to "D", which SetDisplayLanguage maps to de-CH.
    ''' </summary>
    Public Sub InitRepSrv(appIdNr As Integer, provider As String, connString As String, repFilesPath As String, repDefaultZipPath As String, userName As String, langCode As String)
        '==============================================================
        '1. InitStuff (aufrufen vor irgendwas)
        '==============================================================
        If String.IsNullOrWhiteSpace(provider) Then Throw New ArgumentNullException("provider")
        Dim parsedProvider As ProviderName
        If Not [Enum].TryParse(Of ProviderName)(provider, True, parsedProvider) Then
            Throw New ArgumentException("Ungültiger Provider. Gültige Werte sind: sql, odbc oder oledb.")
        End If
        If String.IsNullOrWhiteSpace(connString) Then Throw New ArgumentNullException("connString")
        If String.IsNullOrWhiteSpace(repFilesPath) Then Throw New ArgumentNullException("repFilesPath")
        If String.IsNullOrWhiteSpace(userName) Then Throw New ArgumentNullException("userName")
        If String.IsNullOrWhiteSpace(langCode) Then langCode = "D"

        ' DoNotStoreInRegistry is a shared setting and is set before the constructor runs.
        If _repApp Is Nothing Then
            ReportServerManager.DoNotStoreInRegistry = True
            _repApp = New ReportServerManager
        End If

        ' StyleTemplateNr is shared and is forced to Classic; an existing tree was styled under
        ' the old template, so the theme is reapplied to it.
        If Not ReportServerManager.StyleTemplateNr = Api.TemplateName.Classic Then
            ReportServerManager.StyleTemplateNr = Api.TemplateName.Classic
            If RptTreeViewControl1 IsNot Nothing Then
                ThemeSelector.ApplyTheme(RptTreeViewControl1, ReportServerManager.StyleTemplateNr)
            End If
        End If

        _repApp.ImplementedInApp = CType(appIdNr, AppType)
        _repApp.MnuAdminModeIsVisible = False
        _repApp.IsDisabledRptBtns = True
        _repApp.ReportPath = repFilesPath
        _repApp.DefaultReportsZipFilePath = repDefaultZipPath
        _repApp.CurrentUser = userName

        ' Auto import and the language are set only after a successful connection; since
        ' SetDisplayLanguage builds the tree, a failed connection leaves no tree, and
        ' SetCompanyNr, SetBusinessYear and OpenReport then do nothing.
        If _repApp.SetConnection(parsedProvider, connString, ReportServerManager.GetDBMigOptions(False)) Then
            _repApp.AutoImportEnabled = True
            _repApp.RepDataProviderName = parsedProvider
            _repApp.RepDataConnectionString = connString
            SetDisplayLanguage(langCode)
        End If
    End Sub

    ''' <summary>
    ''' Returns False when InitRepSrv has not run yet; otherwise it returns the manager's own
    ''' result.
    ''' </summary>
    Public Function StartAutoImport(searchDirectory As String, impFileNameStartsWith As String) As Boolean
        If _repApp Is Nothing Then Return False

        Return _repApp.StartAutoImport(searchDirectory, impFileNameStartsWith, False)
    End Function

    ''' <summary>
    ''' Requires both the tree and the manager, so it only works after InitRepSrv has connected
    ''' successfully.
    ''' </summary>
    Public Function SetCompanyNr(number As Integer) As Boolean
        If RptTreeViewControl1 Is Nothing Then Return False
        If _repApp Is Nothing Then Return False

        Return _repApp.Variables.Update(RptVariables.CompanyNr, number)
    End Function

    Public Function SetBusinessYear(number As Integer, startDate As Date, endDate As Date, startDateCompany As Date, endDateCompany As Date) As Boolean
        If RptTreeViewControl1 Is Nothing Then Return False
        If _repApp Is Nothing Then Return False

        ' Every update is attempted even after one fails, and the result is True only if all five
        ' succeed; if only EndDateBY fails, the other four values are still stored and False is
        ' returned.
        Dim isOk = True
        If Not _repApp.Variables.Update(RptVariables.BusinessYearNr, number) Then
            isOk = False
        End If
        If Not _repApp.Variables.Update(RptVariables.BeginDateBY, startDate) Then
            isOk = False
        End If
        If Not _repApp.Variables.Update(RptVariables.EndDateBY, endDate) Then
            isOk = False
        End If
        If Not _repApp.Variables.Update(RptVariables.BeginDateCompany, startDateCompany) Then
            isOk = False
        End If
        If Not _repApp.Variables.Update(RptVariables.EndDateCompany, endDateCompany) Then
            isOk = False
        End If

        Return isOk
    End Function

    Public Function SetDisplayLanguage(langCode As String) As Boolean
        If _repApp Is Nothing Then Return False
        ' Only one-character codes are accepted; "DE" returns False and leaves the current tree
        ' and culture untouched.
        If String.IsNullOrWhiteSpace(langCode) OrElse langCode.Length <> 1 Then Return False

        ' The tree is destroyed first because InitRptTreeView does nothing while a tree exists;
        ' rebuilding after the culture change makes the new controls load their resources in the
        ' new language.
        Call DestroyRptTreeView()
        _repApp.DisplayLanguage = langCode(0)

        Dim currCulture As System.Globalization.CultureInfo
        ' The switch reads the value back from the manager, and any letter not listed, for example
        ' "X", ends up with de-CH.
        Select Case _repApp.DisplayLanguage
            Case "F"c
                currCulture = System.Globalization.CultureInfo.GetCultureInfo("fr-CH")
            Case "I"c
                currCulture = System.Globalization.CultureInfo.GetCultureInfo("it-CH")
            Case "E"c
                currCulture = System.Globalization.CultureInfo.GetCultureInfo("en-US")
            Case Else '"D"
                currCulture = System.Globalization.CultureInfo.GetCultureInfo("de-CH")
        End Select

        '2. WinForms
        Thread.CurrentThread.CurrentUICulture = currCulture
        ' The culture applies to the calling thread, which affects how dates and numbers are
        ' formatted there.
        Thread.CurrentThread.CurrentCulture = currCulture
        Application.CurrentCulture = currCulture

        ' These resource classes look up strings through their own Culture property, independent
        ' of the thread culture, so each one is set explicitly.
        RptSrvApiStrings.Culture() = currCulture
        RptSrvUIStrings.Culture() = currCulture
        Ixtelix.DBExpImp.Api.GlobalStrings.Culture() = currCulture

        ' The nodes are reset so that the rebuilt tree creates its labels in the new language.
        _repApp.ResetNodes()
        InitRptTreeView()

        Return True
    End Function

    ''' <summary>
    ''' Achtung! Bei Verwendung von Dock- oder Anchoring-Eigenschaften bringt dieser Methode 
    ''' kein Resultat, da intern die RptTreeViewCtrl-Instanz an "Newsize" bzw. die
    ''' interne ElementHost1-Instanz an "oldsize" angepasst wird!
    ''' </summary>
    Public Sub PBResize(newWidth As Integer, newHeight As Integer)
        Me.Size = New Size(newWidth, newHeight)
        ' The host element gets the same size so that the WPF content fills the whole control.
        ElementHost1.Size = New Size(newWidth, newHeight)
        Refresh() 'ohne Refresh wuerde erst beim naechsten Focus-Wechsel neu gezeichnet
    End Sub

    ''' <summary>
    ''' open report
    ''' </summary>
    Public Sub OpenReport(repCode As String)
        ' Does nothing before the tree has been built.
        If RptTreeViewControl1 Is Nothing Then Exit Sub

        Call RptTreeViewControl1.MainRptTree.OpenReport(repCode)
    End Sub

    Public Sub EnableDisableAdminMode(value As Boolean)
        ' Before InitRepSrv the value is discarded, not kept for later.
        If _repApp IsNot Nothing Then _repApp.AdminMode = value
    End Sub

    ''' <summary>
    ''' The pack URI loads an image resource embedded in the wrapper assembly into a shared
    ''' property, so the most recent call decides which icon is set.
    ''' </summary>
    Public Sub LoadAnbuIco()
        WindowHelper.SpecialWindowIcon = New System.Windows.Media.Imaging.BitmapImage(New System.Uri("pack://application:,,,/Ixtelix.ReportServer.ComWrapper;component/Resources/Anbu.png"))
    End Sub
    Public Sub LoadKoreIco()
        WindowHelper.SpecialWindowIcon() = New System.Windows.Media.Imaging.BitmapImage(New System.Uri("pack://application:,,,/Ixtelix.ReportServer.ComWrapper;component/Resources/Kore.png"))
    End Sub

    ''' <summary>
    ''' The guards make repeated calls harmless, and a manager must exist.
    ''' </summary>
    Private Sub InitRptTreeView()
        If _repApp Is Nothing Then Exit Sub
        If RptTreeViewControl1 IsNot Nothing Then Exit Sub

        RptTreeViewControl1 = New RptTreeViewControl()

        ' Layout is suspended while the child is swapped; passing False skips an immediate layout
        ' pass.
        Me.SuspendLayout()
        Me.ElementHost1.Child = RptTreeViewControl1
        Me.ResumeLayout(False)

        ' Handlers on both trees ensure that a click in either one updates RepCode.
        AddHandler RptTreeViewControl1.MainRptTree.RptClicked, AddressOf OnRptClicked
        AddHandler RptTreeViewControl1.FavReportTree.RptClicked, AddressOf OnRptClicked

        'Reset View
        RptTreeViewControl1.DataContext = _repApp
        ' The manager becomes the DataContext, so the WPF bindings of the tree read their data
        ' from it.
        RptTreeViewControl1.UpdateLayout()
    End Sub

    Private Sub DestroyRptTreeView()
        If RptTreeViewControl1 Is Nothing Then Exit Sub

        ' The handlers are removed before the reference is dropped so that the discarded trees no
        ' longer call OnRptClicked.
        RemoveHandler RptTreeViewControl1.MainRptTree.RptClicked, AddressOf OnRptClicked
        RemoveHandler RptTreeViewControl1.FavReportTree.RptClicked, AddressOf OnRptClicked

        Me.SuspendLayout()
        Me.ElementHost1.Child = Nothing
        Me.ResumeLayout(False)

        ' Clearing the field allows the next InitRptTreeView call to create a fresh tree.
        RptTreeViewControl1 = Nothing
    End Sub

    ''' <summary>
    ''' COM clients find the class by these GUIDs, so existing registrations depend on them staying
    ''' unchanged.
    ''' </summary>
    Public Const ClassId As String = "F51132F0-7E51-42FD-8484-429CC3930329"
    Public Const InterfaceId As String = "9DC64A5E-BDC3-45EE-97E0-5967460EE6CF"
    Public Const EventsId As String = "FD414E10-ACEA-4631-9621-26ABAD331DBD"
    Private Const BitmapId As Integer = 101     'toolbox bitmap for Manifests

    <EditorBrowsable(EditorBrowsableState.Never),
     ComRegisterFunction()>
    Private Shared Sub Register(ByVal t As Type)
        ' Runs during COM registration of the assembly and passes the bitmap id as a string.
        ComRegistration.RegisterControl(t, BitmapId.ToString)
    End Sub
    <EditorBrowsable(EditorBrowsableState.Never),
     ComUnregisterFunction()>
    Private Shared Sub Unregister(ByVal t As Type)
        ' Runs during COM unregistration and undoes what Register did.
        ComRegistration.UnregisterControl(t)
    End Sub
    <EditorBrowsable(EditorBrowsableState.Never)>
    Private Shared Function RegFileGen(
            ByVal t As Type, ByVal customCodeBasePath As String) _
            As String
        Return ComRegistration.RegFileGenControl(
            t, customCodeBasePath, BitmapId.ToString)
    End Function

    ''' <summary>
    ''' Forwards the base Click to the COM Click event declared above.
    ''' </summary>
    Private Sub InteropUserControl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub
    ''' <summary>
    ''' Forwards the DoubleClick to the COM DblClick event.
    ''' </summary>
    Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

#Region " ActiveX Control Specific Property Wrappers "
    ''' <summary>
    ''' Visible and Enabled are redeclared in this class so that they become part of its own public
    ''' members and thus of its COM interface.
    ''' </summary>
    Public Overloads Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Visible = Value
        End Set
    End Property
    Public Overloads Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property
    ''' <summary>
    ''' Colours cross the COM boundary as OLE colour integers and are converted in both directions
    ''' by ActiveXControlHelpers.
    ''' </summary>
    Public Overloads Property ForegroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set
    End Property
    Public Overloads Property BackgroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set
    End Property
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            ' The getter always returns Nothing, and the setter below always clears the base
            ' image, showing the message only for a non-null value.
            Return Nothing
        End Get
        Set(ByVal Value As System.Drawing.Image)
            If Value IsNot Nothing Then
                MsgBox("Setting the background image of an Interop " &
                "UserControl is not supported, please use a " &
                "PictureBox instead.",
                MsgBoxStyle.Information)
            End If

            MyBase.BackgroundImage = Nothing
        End Set
    End Property
    ''' <summary>
    ''' Declared here only so that Refresh is exposed on the class; it delegates entirely to the
    ''' base.
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub
#End Region

    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
        ' Focus loss is handled by ActiveXControlHelpers.
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub

#Region " Windows Message Processing "
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2123:OverrideLinkDemandsShouldBeIdenticalToBase")>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        'per MSDN, Msg = 0x0007 is WM_SETFOCUS
        If m.Msg = 7 Then
            ' Raises Enter when the window receives focus from Win32.
            Me.OnEnter(New EventArgs)

            'per MSDN, Msg = 0x0210 is WM_PARENTNOTIFY, WParam = 0x0201 is WM_LBUTTONDOWN,
            ' 0x0204 is WM_RBUTTONDOWN
        ElseIf m.Msg = &H210 AndAlso
            (m.WParam.ToInt32 = &H201 OrElse m.WParam.ToInt32 = &H204) Then
            ' A mouse button press in a child raises Enter only if focus is not already inside the
            ' control, which avoids a second Enter.
            If Not Me.ContainsFocus Then Me.OnEnter(New EventArgs)

            'per MSDN, WM_DESTROY (Msg = 0x0002)
        ElseIf m.Msg = &H2 AndAlso
            Not Me.IsDisposed AndAlso Not Me.Disposing Then
            ' Disposes the control when the host destroys its window; the checks prevent disposing
            ' twice.
            Me.Dispose()
        End If

        ' Every message, including the three handled above, still goes on to the base procedure.
        MyBase.WndProc(m)
    End Sub
#End Region

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")>
    Private Sub InteropUserControl_ControlAdded(sender As Object, e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ' Each added child gets ValidationHandler wired by the helper, so leaving through any
        ' child triggers the validation below.
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    ''' <summary>
    ''' Acts only once focus has left the whole control: it raises Leave and, if CausesValidation is
    ''' set, raises Validating; on cancel it returns focus to the active child if there is one,
    ''' otherwise it raises Validated.
    ''' </summary>
    Friend Sub ValidationHandler(sender As Object, e As EventArgs)
        If Not Me.ContainsFocus Then
            OnLeave(e)

            If Me.CausesValidation Then
                Dim validationArgs = New CancelEventArgs()
                OnValidating(validationArgs)

                If validationArgs.Cancel = True AndAlso Me.ActiveControl IsNot Nothing Then
                    Me.ActiveControl.Focus()
                Else
                    OnValidated(e)
                End If
            End If
        End If
    End Sub

End Class
