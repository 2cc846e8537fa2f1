' Checks at startup that this installation holds a valid license and keeps a periodic audit trail
' of its use. InitManager reads the license from a LicReaderManager, then either registers it as
' the first license, verifies this device or user against the stored activated modules, or
' replaces the registration when a different license file appears. Lookups always start from the
' device and user identity captured in the fields, combined with ConcatString into "name|name"
' keys and "id|id" values. When no match is found, the modal activation window is shown, and its
' view model works back through this manager. StartTimerToCreateLCProofEntry must be called after
' a module is activated, because each timer tick writes an LCProof row using the module's code.
#Region "Imports"

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Ixtelix.Data.Core
Imports Ixtelix.Data
Imports Ixtelix.LicReader
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows


#End Region

#Region "Enumerations & mngmt class"

''' <summary>
''' Manager over the license-check data set that is passed to BaseManager. Its collections are
''' created lazily and cached in the base by name, so each getter builds its collection at most
''' once.
''' </summary>
<DisplayName("LicCheckManager")>
<System.ComponentModel.Description("Lädt die Daten aus der Danbank und ermöglicht den Zugriff auf die Entitätsklassen.")>
Public Class LicCheckManager : Inherits BaseManager(Of LicCheckMngrDataSet)
    Implements ILicCheckManager

#Region "Private variables"

    ''' <summary>
    ''' Set by InitManager. Before that it is Nothing, and FindModule then skips the terminal-server
    ''' lookups and GetValidServerNames returns an empty array.
    ''' </summary>
    Private CurrentLicense As LicenseData
    ''' <summary>
    ''' Timer period in minutes. StartTimerToCreateLCProofEntry turns it into 15 * 60 * 1000 =
    ''' 900000 ms.
    ''' </summary>
    Private ReadOnly intervalInMinutes As Integer = 15
    ''' <summary>
    ''' Cache for ActiveModules, built on its first read.
    ''' </summary>
    Private _ActiveModules As ActivatedModules
    ''' <summary>
    ''' Set only by SearchTSServerDevice, where it holds the last server lookup, which may be
    ''' Nothing or inactive. TimerCallback falls back to it when FindActivatedModule finds nothing.
    ''' </summary>
    Private _ActivatedModule As ActivatedModule
    ''' <summary>
    ''' Only one timer is kept. A second call to StartTimerToCreateLCProofEntry replaces this
    ''' reference with a new timer.
    ''' </summary>
    Private _timer As System.Threading.Timer
    ''' <summary>
    ''' Holds the proof settings that TimerCallback reuses on every tick. It is not a stored row.
    ''' </summary>
    Private _lCProof As LCProof
    ''' <summary>
    ''' False until the first successful tick. After that, every tick switches the entry type to
    ''' Periodical.
    ''' </summary>
    Private FirstLogin As Boolean = False
    Private _DeviceName As String = My.Computer.Name
    Private _DeviceId As String = RegistryAccessHelper.GetDeviceIdFromRegistry()
    Private _UserName As String = Environment.UserName
    Private _UserID As String = RegistryAccessHelper.GetUserIdFromRegistry()
    ''' <summary>
    ''' VB runs field initializers in declaration order, after the base constructor. This line must
    ''' stay below _DeviceName and _UserName, because DeviceName and UserName read those fields.
    ''' Example: device "PC01" and user "user1" give "PC01|user1".
    ''' </summary>
    Private _DeviceAndUserNames As String = ConcatString(DeviceName, UserName)
    ''' <summary>
    ''' Builds the matching ID pair in the same "deviceId|userId" form. It depends on _DeviceId and
    ''' _UserID already being initialized above.
    ''' </summary>
    Private _DeviceAndUserIds As String = ConcatString(DeviceId, UserID)
    Private _OSType As Version = Environment.OSVersion.Version
    ''' <summary>
    ''' A missing registry value becomes an empty string before upper-casing. This means
    ''' CheckActivatedModule can call Contains without a null check, and its "CLIENT" test ignores
    ''' case.
    ''' </summary>
    Private _InstallationType As String = If(RegistryAccessHelper.GetRegistryInstallationType(), String.Empty).ToUpperInvariant

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Uses the shared instance from LicCheckMngrDataSet.GetInstance, so every manager works on the
    ''' same data set.
    ''' </summary>
    Public Sub New()
        MyBase.New(LicCheckMngrDataSet.GetInstance())
    End Sub

#End Region

#Region "Properties, Links and Collections"

    ''' <summary>
    ''' Passes straight through to the data set, so every manager sharing that instance sees the
    ''' same value.
    ''' </summary>
    Public Property CurrentUser As String Implements ILicCheckManager.CurrentUser
        Get
            Return DS.CurrentUser
        End Get
        Set(value As String)
            DS.CurrentUser = value
        End Set
    End Property

#Region "Collections"

    Public Shadows ReadOnly Property ActivatedModules As ActivatedModules Implements ILicCheckManager.ActivatedModules
        Get
            If GetCollection("ActivatedModules") Is Nothing Then SetCollection("ActivatedModules", New ActivatedModules(Me))
            Return GetCollection(Of ActivatedModules)("ActivatedModules")
        End Get
    End Property

    ''' <summary>
    ''' The noLoadData argument counts only on the first read. Later reads return the cached
    ''' "ActivatedModulesNld" collection whatever value is passed.
    ''' </summary>
    Default Public Shadows ReadOnly Property ActivatedModulesNld(ByVal noLoadData As Boolean) As ActivatedModules Implements ILicCheckManager.ActivatedModulesNld
        Get
            If GetCollection("ActivatedModulesNld") Is Nothing Then SetCollection("ActivatedModulesNld", New ActivatedModules(Me, noLoadData))
            Return GetCollection(Of ActivatedModules)("ActivatedModulesNld")
        End Get
    End Property

    Public Shadows ReadOnly Property LCProofs As LCProofs Implements ILicCheckManager.LCProofs
        Get
            If GetCollection("LCProofs") Is Nothing Then SetCollection("LCProofs", New LCProofs(Me))
            Return GetCollection(Of LCProofs)("LCProofs")
        End Get
    End Property

    ''' <summary>
    ''' Same caching as ActivatedModulesNld: the first noLoadData value decides how the cached
    ''' collection was built.
    ''' </summary>
    Public Shadows ReadOnly Property LCProofsNld(ByVal noLoadData As Boolean) As LCProofs Implements ILicCheckManager.LCProofsNld
        Get
            If GetCollection("LCProofsNld") Is Nothing Then SetCollection("LCProofsNld", New LCProofs(Me, noLoadData))
            Return GetCollection(Of LCProofs)("LCProofsNld")
        End Get
    End Property

    Public Shadows ReadOnly Property RegisteredLicenses As RegisteredLicenses Implements ILicCheckManager.RegisteredLicenses
        Get
            If GetCollection("RegisteredLicenses") Is Nothing Then SetCollection("RegisteredLicenses", New RegisteredLicenses(Me))
            Return GetCollection(Of RegisteredLicenses)("RegisteredLicenses")
        End Get
    End Property
    ''' <summary>
    ''' Same caching as ActivatedModulesNld: the first noLoadData value decides how the cached
    ''' collection was built.
    ''' </summary>
    Public Shadows ReadOnly Property RegisteredLicensesNld(ByVal noLoadData As Boolean) As RegisteredLicenses Implements ILicCheckManager.RegisteredLicensesNld
        Get
            If GetCollection("RegisteredLicensesNld") Is Nothing Then SetCollection("RegisteredLicensesNld", New RegisteredLicenses(Me, noLoadData))
            Return GetCollection(Of RegisteredLicenses)("RegisteredLicensesNld")
        End Get
    End Property

#End Region


#Region "Other Properties and Links"

    ''' <summary>
    ''' Returns activated modules with Deactivate = false.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ActiveModules() As ActivatedModules
        Get
            ' The filtered collection is created once and kept. It is given both the IsActive
            ' query and the source collection, instead of a copy of the items.
            If _ActiveModules Is Nothing Then
                _ActiveModules = New ActivatedModules(Me, Function() From itm In Me.ActivatedModules Where itm.IsActive, Me.ActivatedModules)
            End If
            Return _ActiveModules
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the license is already registered.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property IsLicenseRegistered(ByVal licRefNumber As Guid) As Boolean
        Get
            ' Guid.ToString gives the hyphenated lowercase form. Stored reference numbers are
            ' compared through ItemByLicenseRefNumber in that form.
            Return RegisteredLicenses.ItemByLicenseRefNumber(licRefNumber.ToString) IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing or the activated module of the current device and user.
    ''' It's only returned if the module is active.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ActivatedModule() As ActivatedModule
        Get
            ' Nothing is cached here. Every read searches again through FindModule, so a module
            ' removed or deactivated in between is seen on the next read.
            Return FindActivatedModule()
        End Get
    End Property

    Public ReadOnly Property OldActivatedModule() As ActivatedModule
        Get
            ' Finds entries in the older form, where Key is just the device name and Value just
            ' the device ID, without the user part that ConcatString adds.
            Return ActivatedModules.ItemByKeyAndValue(DeviceName, DeviceId)
        End Get
    End Property

    Public ReadOnly Property ServerActivatedModuleUserName() As ActivatedModule
        Get
            ' Searches only active modules by user name. The server branch of CheckActivatedModule
            ' uses it to decide whether this user was activated on a terminal server.
            Return ActiveModules.ItemByUserName(UserName)
        End Get
    End Property
    Public ReadOnly Property ServerActivateModelDeviceName() As ActivatedModule
        Get
            ' Active-module lookup by device name. In the server branch it decides whether
            ' SearchCurrentDevice or SearchTSServerDevice runs.
            Return ActiveModules.ItemByDeviceName(DeviceName)
        End Get
    End Property

#End Region

#End Region

#Region "Properties"

    Public ReadOnly Property LCProof() As LCProof
        Get
            ' The settings object is created on first use. StartTimerToCreateLCProofEntry fills it
            ' before the timer starts, and TimerCallback reads it back on each tick.
            If _lCProof Is Nothing Then _lCProof = New LCProof()
            Return _lCProof
        End Get
    End Property
    Public ReadOnly Property DeviceName() As String
        Get
            Return _DeviceName
        End Get
    End Property
    Public ReadOnly Property DeviceId() As String
        Get
            Return _DeviceId
        End Get
    End Property
    Public ReadOnly Property UserName() As String
        Get
            Return _UserName
        End Get
    End Property
    Public ReadOnly Property UserID() As String
        Get
            Return _UserID
        End Get
    End Property
    Public ReadOnly Property DeviceAndUserNames() As String
        Get
            Return _DeviceAndUserNames
        End Get
    End Property
    Public ReadOnly Property DeviceAndUserIds() As String
        Get
            Return _DeviceAndUserIds
        End Get
    End Property
    Public ReadOnly Property OSType As Version
        Get
            Return _OSType
        End Get
    End Property

    Public ReadOnly Property InstallationType() As String
        Get
            Return _InstallationType
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Stores the proof settings, then starts the timer with due time 0. The first entry is
    ''' therefore written at once on a thread-pool thread, and then every 15 minutes. Any error
    ''' while setting up is wrapped in an InvalidOperationException.
    ''' </summary>
    Public Sub StartTimerToCreateLCProofEntry(entryType As EntryType, IsSignIn As Boolean, dbProfile As String,
                                              dbName As String, dbServerName As String, Optional appLogin As String = "",
                                              Optional licensedModuleNumber As Integer = 0, Optional checkingText As String = "")
        Try
            LCProof.EntryType = entryType
            LCProof.DBProfile = dbProfile
            LCProof.DBName = dbName
            LCProof.DBServerName = dbServerName
            LCProof.APPLogin = appLogin
            LCProof.CheckingText = checkingText
            ' Assigning a new timer does not dispose a timer that was stored earlier.
            _timer = New System.Threading.Timer(AddressOf TimerCallback, Nothing, 0, intervalInMinutes * 60 * 1000)
        Catch ex As Exception
            Throw New InvalidOperationException("Error - StartTimerToCreateLCProofEntry", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on each timer tick. It picks a module code, writes one LCProof row with IsSignIn =
    ''' True, and marks the first login as done.
    ''' </summary>
    Public Sub TimerCallback(state As Object)
        ' The first tick keeps the entry type given to StartTimerToCreateLCProofEntry. Every later
        ' tick is recorded as Periodical, because FirstLogin is already True by then.
        If FirstLogin Then
            LCProof.EntryType = EntryType.Periodical
        End If
        Try
            Dim localActivatedModule = ActivatedModule
            Dim outerActivatedModule = _ActivatedModule

            ' At least one module is required, because the proof row records its code. With
            ' neither module found the tick fails, and no row is written.
            If localActivatedModule Is Nothing AndAlso outerActivatedModule Is Nothing Then
                Throw New InvalidOperationException("ActivatedModule is nothing!")
            End If
            ' The module found for this device and user comes first. The module found through a
            ' terminal-server lookup is used only if the first is missing. Because of the check
            ' above, the final 0 cannot be reached.
            Dim codeOnly = If(localActivatedModule IsNot Nothing, localActivatedModule.CodeOnly,
                    If(outerActivatedModule IsNot Nothing, outerActivatedModule.CodeOnly, 0))

            CreateLCProofEntry(LCProof.EntryType, True, LCProof.DBProfile, LCProof.DBName, LCProof.DBServerName, LCProof.APPLogin, codeOnly, LCProof.CheckingText)
            ' Set only after the row was saved, so a failed first tick keeps the caller's entry
            ' type for the next try.
            If Not FirstLogin Then FirstLogin = True
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
            Throw New InvalidOperationException("Error - TimerCallback", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Joins with "|" as separator, for example ("PC01", "user1") gives "PC01|user1". Keys, values
    ''' and codes of activated modules are all built this way, and the terminal-server keys in
    ''' SearchTSServerDevice too.
    ''' </summary>
    Public Function ConcatString(ParamArray values As String()) As String
        Return String.Join("|", values)
    End Function

    ''' <summary>
    ''' Moves a module stored in the older device-only form to the device-and-user form. It also
    ''' appends "True" and "1" to its code, so code "3" becomes "3|True|1", and then saves it.
    ''' </summary>
    Private Sub ActivateLicenseForOldModules()
        '#### Set OldActivatedModules with new Key & Value
        If OldActivatedModule Is Nothing Then Return
        ' The entry to rewrite is looked up again by key alone, after OldActivatedModule confirmed
        ' that a matching key and value pair exists.
        Dim currentActivatedModule = ActivatedModules.ItemByKey(DeviceName)
        If currentActivatedModule Is Nothing Then Return
        'Assign the new Key and Value to currentActivatedModule fields
        currentActivatedModule.Key = DeviceAndUserNames
        currentActivatedModule.Value = DeviceAndUserIds
        Dim currentCode As String = ConcatString(currentActivatedModule.Code, "True", "1")
        currentActivatedModule.Code = currentCode
        currentActivatedModule.Save(False)

    End Sub
    ''' <summary>
    ''' Removes every activated module whose CodeOnly is 0 and saves once. CheckActivatedModule runs
    ''' this after ActivateLicenseForOldModules, so migration happens before the purge.
    ''' </summary>
    Private Sub DeleteInvalidFormatModules()
        If ActivatedModules Is Nothing OrElse ActivatedModules.Count = 0 Then Return
        ' Matches are collected first and removed in a second loop, because removing from
        ' ActivatedModules while enumerating it would break the For Each.
        Dim invalidFormatModules As New List(Of ActivatedModule)
        For Each activatedMod In ActivatedModules
            If activatedMod Is Nothing Then Continue For
            If activatedMod.CodeOnly = 0 Then
            Else
                Continue For
            End If

            invalidFormatModules.Add(activatedMod)
        Next
        If invalidFormatModules.Count = 0 Then Return

        For Each activeMod As ActivatedModule In invalidFormatModules
            ActivatedModules.Remove(activeMod)
        Next
        ActivatedModules.Save(False)

    End Sub

    ''' <summary>
    ''' Shared by all managers. It is built once per process on first use.
    ''' </summary>
    Private Shared _dbMigOptions As DBMigrationOptions

    ''' <summary>
    ''' Migration options with the schema embedded in the resources and Silent set. They are passed
    ''' to every SetConnection call.
    ''' </summary>
    Public Shared Function GetDBMigOptions() As DBMigrationOptions
        If _dbMigOptions Is Nothing Then
            _dbMigOptions = New DBMigrationOptions With {
                .DBShemaFileData = My.Resources.LicCheckDBSchema,
                .Silent = True
            }
        End If
        Return _dbMigOptions
    End Function

    Public Overloads Function SetConnection(provider As ProviderName, connString As String) As Boolean
        Trace.WriteLine("Start SetConnection")
        Trace.WriteLine("provider: " & provider.ToString)
        ' Logs only whether a connection string was given. Its contents never reach the trace.
        Trace.WriteLine("connString: " & If(String.IsNullOrEmpty(connString), String.Empty, "(set)"))
        ' The base connects with the shared migration options, so the license schema is applied as
        ' part of connecting.
        Return MyBase.SetConnection(provider, connString, GetDBMigOptions)
    End Function

    ''' <summary>
    ''' Entry point of the license check. It returns True only when this device or user ends up with
    ''' an activated module. Both arguments are required, and the license must carry a customer key
    ''' and a reference number.
    ''' </summary>
    Public Function InitManager(activableModules As List(Of LicensedModule), licReaderManager As LicReaderManager) As Boolean
        If activableModules Is Nothing Then Throw New ArgumentNullException(NameOf(activableModules))
        If licReaderManager Is Nothing Then Throw New ArgumentNullException(NameOf(licReaderManager))
        CurrentLicense = licReaderManager.License

        ' An empty customer or reference GUID stops the check with an error box before any stored
        ' data is touched.
        If CurrentLicense.CustKey = Guid.Empty Then
            ShowError(LicenseCheckManagerStrings.MsgLicenseMissingCustomerIdentifier, LicenseCheckManagerStrings.TitleLicenseMissingCustomerId)
            Return False
        End If
        If CurrentLicense.LicenseRefNumber = Guid.Empty Then
            ShowError(LicenseCheckManagerStrings.MsgLicenseMissingReferenceNumber, LicenseCheckManagerStrings.TitleLicenseMissingReferenceNumber)
            Return False
        End If

        '#### If there are not any registered licenses - then register the new license as first one
        If RegisteredLicenses.Count = 0 Then
            Return RegisterFirstLicense(CurrentLicense, activableModules, licReaderManager)
        End If

        '#### Get the registered license and check the license is the same as registered license
        Dim registeredLic = RegisteredLicenses.Item(0)
        ' Compared as strings ignoring case, because the GUID's ToString form is lowercase while
        ' the stored text might be in another case.
        If String.Equals(CurrentLicense.LicenseRefNumber.ToString, registeredLic.LicenseRefNumber, StringComparison.CurrentCultureIgnoreCase) Then

            '#### Check the registered license is activated
            Return CheckActivatedModule(registeredLic, CurrentLicense, activableModules, licReaderManager)

        End If

        '#### Check the newLicense is for the same customer
        Return RegisterNewLicenseFile(registeredLic, CurrentLicense, activableModules, licReaderManager)
    End Function

    ''' <summary>
    ''' Keeps WPF out of InitManager, so that its checks also run where WPF is missing (Mono
    ''' compiles a method with a WPF call as a whole).
    ''' </summary>
    Private Shared Sub ShowError(message As String, title As String)
        MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    ''' <summary>
    ''' Verifies an already registered license for this device or user, and returns True as soon as
    ''' a match is confirmed. Otherwise it opens the activation window and returns True only if the
    ''' window ends with DialogResult 0 and an active module exists afterwards.
    ''' </summary>
    Private Function CheckActivatedModule(registeredLic As RegisteredLicense, newLicense As LicenseData,
                                          activableModules As List(Of LicensedModule), licReaderManager As LicReaderManager) As Boolean
        If licReaderManager Is Nothing Then Throw New ArgumentNullException(NameOf(licReaderManager))
        Dim upperDeviceName = Me.DeviceName.ToUpperInvariant
        ' Migration of old-format entries and removal of zero-code entries run first, so the
        ' lookups below only see entries in the current form.
        ActivateLicenseForOldModules()
        DeleteInvalidFormatModules()

        '#### Check the current version of OS (minimum after Xp)
        If OSType.Major >= 6 AndAlso OSType.Minor >= 0 Then

            '#### For each device install LC (Client part)
            If InstallationType.Contains("CLIENT") Then

                ' ActivatedModule only finds active entries, so an inactive entry for this device
                ' and user counts as absent here.
                Dim isCurrentActivatedModPresent = ActivatedModule IsNot Nothing
                If ActiveModules.Count > 0 Then
                    If isCurrentActivatedModPresent Then
                        'Check if this workstation is in active devices list
                        If SearchCurrentDevice(activableModules) Then Return True
                    Else
                        'Check if this device was activated when a TS named server was licensed
                        If SearchTSServerDevice(newLicense, upperDeviceName) Then Return True
                    End If
                End If

            Else

                '#### For RoyalTS or TS or Citrix activation (licensed by User name or an TS named server)
                'Check if this workstation is in active users list
                Dim isServerCurrentActivatedModUserNamePresent = ServerActivatedModuleUserName IsNot Nothing
                ' On a server, a user match alone is not enough. The device match decides between
                ' checking the module's code and searching the licensed server names.
                Dim isServerCurrentActivatedModDeviceNamePresent = ServerActivateModelDeviceName IsNot Nothing
                If ActiveModules.Count > 0 AndAlso isServerCurrentActivatedModUserNamePresent Then
                    'Check if this device was activated under this user
                    If isServerCurrentActivatedModDeviceNamePresent Then
                        If SearchCurrentDevice(activableModules) Then Return True
                    Else
                        If SearchTSServerDevice(newLicense, upperDeviceName) Then Return True
                    End If

                End If

            End If

            '#### If the current module (licensed by system-name or username) is NOT activated yet and
            If CurrentLicense.IsTSLicense Then
                ' For terminal-server licenses, entries for machines that are no longer listed in
                ' the license are removed before the activation window opens.
                CleanUpServerNames()
            End If
            '#### Check if the license is activated for this device and/or user
            '### Show ActivateLicense form
            Dim cw = New ActivatedLicensesWindow()
            ' The view model receives this manager, so activations made in the window go into the
            ' same collections that ActivatedModule reads afterwards.
            Dim cmd = New ActivatedLicensesViewModel(activableModules, Me, licReaderManager, False, False, False)
            cw.DataContext = cmd
            cw.ShowDialog()
            ' ActivatedModule is searched again on each read here. It reflects whatever the window
            ' saved.
            If cmd.DialogResult = 0 AndAlso ActivatedModule IsNot Nothing AndAlso ActivatedModule.IsActive Then
                If CurrentLicense.IsTSLicense Then
                    ' After a successful terminal-server activation, the user's other entries are
                    ' removed, and only the one just activated is kept.
                    CleanUp(ActivatedModule)
                End If
                Return True
            End If

        End If
        Return False
    End Function

    ''' <summary>
    ''' Precondition: ActivatedModule is not Nothing, which the caller has checked. Returns True if
    ''' the module's code is still among the licensed modules. Otherwise it deregisters that entry
    ''' and returns False, so the caller goes on to the activation window.
    ''' </summary>
    Private Function SearchCurrentDevice(activableModules As List(Of LicensedModule)) As Boolean
        '#### Check the current device (servername) under activated module still has license

        Dim csm = (From itm In activableModules Where Equals(itm.Code, ActivatedModule.CodeOnly)).FirstOrDefault
        '#### If the current device under activated modules hasn't license yet, deregister the activated module
        If csm Is Nothing Then
            ' Each read of ActivatedModule searches again. Here, and in the two lines below, it
            ' still finds the same entry because nothing changed in between.
            MessageBox.Show(String.Format(LicenseCheckManagerStrings.MsgActivatedModuleWillBeDeregistered, ActivatedModule.CodeOnly),
                LicenseCheckManagerStrings.TitleInvalidRegisteredModule, MessageBoxButton.OK, MessageBoxImage.Warning)
            ActivatedModules.Remove(ActivatedModule)
            ActivatedModules.Save(False)
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Succeeds when this machine is one of the license's server names and some listed server has
    ''' an active entry for the current user. The key tried is ConcatString(server, user), for
    ''' example "TS01|user1".
    ''' </summary>
    Private Overloads Function SearchTSServerDevice(newLicense As LicenseData, SystemName As String) As Boolean
        If newLicense.IsTSLicense AndAlso Not String.IsNullOrWhiteSpace(newLicense.TSServerNames) Then
            Dim serverNames As String() = GetValidServerNames()
            ' SystemName is upper-cased to match GetValidServerNames, which upper-cases the list
            ' too, so the comparison ignores case.
            If serverNames.Contains(SystemName.ToUpperInvariant) Then
                For Each asn In serverNames
                    ' Each try overwrites _ActivatedModule. After a failed search it holds the
                    ' last server's result, which may be Nothing or inactive.
                    _ActivatedModule = ActiveModules.ItemByKey(ConcatString(asn, UserName))
                    If _ActivatedModule IsNot Nothing AndAlso _ActivatedModule.IsActive Then Return True
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Handles a license whose reference number differs from the registered one. Depending on
    ''' customer and demo status it warns, may ask for a password, then clears all registrations and
    ''' activations, registers the new license and opens the activation window.
    ''' </summary>
    Private Overloads Function RegisterNewLicenseFile(registeredLic As RegisteredLicense, newLicense As LicenseData,
                                                      activableModules As List(Of LicensedModule), licReaderManager As LicReaderManager) As Boolean
        If licReaderManager Is Nothing Then Throw New ArgumentNullException(NameOf(licReaderManager))

        Dim currentCustKeyString = newLicense.CustKey.ToString
        ' The stored customer key is compared through its decrypted form, ignoring case, against
        ' the new license's GUID string.
        Dim customerIsRegisteredToCurrentLicense As Boolean = String.Equals(currentCustKeyString, registeredLic.DecryptedCustKey, StringComparison.CurrentCultureIgnoreCase)
        Dim isLicenseDemo As Boolean = registeredLic.DecryptedIsDemo

        '#### Check the customer of the module file, is'nt registered to the module yet
        If customerIsRegisteredToCurrentLicense = False AndAlso isLicenseDemo = False Then

            ' Show messagebox: Lizenzdatei beinhaltet bereits registrierte demolizenz, es msuss ein gültiger Lizenz sein.
            Dim messageText As String = LicenseCheckManagerStrings.MsgDemoLicFoundWithNonDemo
            ' A demo file offered while a different customer's full license is registered:
            ' everything is cleared, the demo is registered, and the window opens with its last
            ' flag True. The method returns False even if activation succeeds, so this start does
            ' not pass the check.
            If newLicense.IsDemoVersion Then
                'Show Messagebox demo lizenz existiert nicht, neue demolicence aktivieren?
                MessageBox.Show(messageText, LicenseCheckManagerStrings.TitleDemoLicenseFound,
                                MessageBoxButton.OK, MessageBoxImage.Information)
                '#### Deregister all existing activated modules and all registered license for new license
                DeregisterAllActivatedModulesAndRegisteredLicenses()

                '#### Register the new license
                RegisteredLicenses.Add(New RegisteredLicense(newLicense.LicenseRefNumber.ToString, newLicense.CustKey.ToString, newLicense.IsDemoVersion))

                '#### Register as first license - show activateWin
                Dim cw = New ActivatedLicensesWindow()
                Dim cmd = New ActivatedLicensesViewModel(activableModules, Me, licReaderManager, False, False, True)
                cw.DataContext = cmd
                cw.ShowDialog()
                Return False
            End If

            ' Show messagebox: Lizenzdatei vom neuen Kund gefunden (es gibt schon ein registriertete Kunde), frage für neue aktivierung des zugriffs.
            messageText = LicenseCheckManagerStrings.MsgNewLicenseWithDifferentCustomerFound
            MessageBox.Show(messageText, LicenseCheckManagerStrings.TitleDifferentCustomerForLicense, MessageBoxButton.OK, MessageBoxImage.Information)
            '#### Request password and check
            Dim success As Boolean = RequestPassword()
            ' Nothing converts to False for a Boolean result, so a failed password ends the check
            ' before anything is deleted.
            If Not success Then Return Nothing

        ElseIf customerIsRegisteredToCurrentLicense = False Then
            ' Show messagebox: Lizenzdatei vom neuen Kund gefunden (es gibt schon ein registriertete Kunde), frage für neue aktivierung des zugriffs.
            Dim messageText As String = LicenseCheckManagerStrings.MsgNewLicenseWithDifferentCustomerFound
            ' The registered license is a demo of another customer, so only a notice is shown,
            ' with no password, before it is replaced.
            MessageBox.Show(messageText, LicenseCheckManagerStrings.TitleDifferentCustomerForLicense, MessageBoxButton.OK, MessageBoxImage.Information)
        End If

        '#### Deregister all existing activated modules and all registered license for new license
        DeregisterAllActivatedModulesAndRegisteredLicenses()

        '#### Register the new license
        RegisteredLicenses.Add(New RegisteredLicense(newLicense.LicenseRefNumber.ToString, newLicense.CustKey.ToString, newLicense.IsDemoVersion))

        Dim licModWindow = New ActivatedLicensesWindow()
        Dim licModVieModel = New ActivatedLicensesViewModel(activableModules, Me, licReaderManager, False, False, False)
        licModWindow.DataContext = licModVieModel
        licModWindow.ShowDialog()

        ' Activation counts only if the window ended with result 0 and a module for this device
        ' and user is active afterwards.
        If licModVieModel.DialogResult = 0 AndAlso ActivatedModule IsNot Nothing Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Registers the first license. A demo license activates the lowest-coded licensed module for
    ''' this device and user at once, with code "n|True|1", and saves both collections without
    ''' showing a window. Other licenses, and a demo with no licensed modules, go through the
    ''' activation window.
    ''' </summary>
    Private Function RegisterFirstLicense(newLicense As LicenseData, activableModules As List(Of LicensedModule), licReaderManager As LicReaderManager) As Boolean
        If licReaderManager Is Nothing Then Throw New ArgumentNullException(NameOf(licReaderManager))
        RegisteredLicenses.Add(New RegisteredLicense(newLicense.LicenseRefNumber.ToString, newLicense.CustKey.ToString, newLicense.IsDemoVersion))
        If newLicense.IsDemoVersion = True Then
            ' DemoLic
            Dim licMod = (From itm In activableModules Order By itm.Code).FirstOrDefault
            If licMod IsNot Nothing Then
                Dim newActivatedModule = New ActivatedModule()
                newActivatedModule.Key = DeviceAndUserNames
                newActivatedModule.Value = DeviceAndUserIds
                newActivatedModule.Code = ConcatString(licMod.Code.ToString, "True", "1")
                Me.ActivatedModules.Add(newActivatedModule)
                Me.RegisteredLicenses.Save(False)
                Me.ActivatedModules.Save(False)
                Return True
            End If
        End If

        Dim licModWindow = New ActivatedLicensesWindow()
        Dim licModVieModel = New ActivatedLicensesViewModel(activableModules, Me, licReaderManager, False, False, False)
        licModWindow.DataContext = licModVieModel
        licModWindow.ShowDialog()

        If licModVieModel.DialogResult = 0 AndAlso ActivatedModule IsNot Nothing Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Shows the password dialog modally and returns the view model's Success flag after it closes.
    ''' </summary>
    Friend Function RequestPassword() As Boolean
        Dim vWin = New PasswordRequestWindow
        Dim vModel = New PasswordRequestViewModel(False)
        vWin.DataContext = vModel
        vWin.ShowDialog()
        Return vModel.Success
    End Function

    ''' <summary>
    ''' Empties both collections. ToList takes a snapshot so that items can be removed while
    ''' looping. This method calls no Save itself.
    ''' </summary>
    Public Sub DeregisterAllActivatedModulesAndRegisteredLicenses()
        '#### Delete all existing activated modules and registered licenses (deregister) in this case deletion possible, 
        '        because all registered licenses have the same customer key.
        '        In this case deletion of registered license means also delete all related activated modules
        For Each regLic In RegisteredLicenses.ToList
            RegisteredLicenses.Remove(regLic)
        Next
        For Each actMod In ActivatedModules.ToList
            ActivatedModules.Remove(actMod)
        Next
    End Sub

    ''' <summary>
    ''' Appends one audit row for this device and user, with both IP addresses and the local time,
    ''' and saves it straight away. The timer calls it on every tick.
    ''' </summary>
    Public Sub CreateLCProofEntry(entryType As EntryType, IsSignIn As Boolean, dbProfile As String,
                                  dbName As String, dbServerName As String, Optional appLogin As String = "",
                                  Optional licensedModuleNumber As Integer = 0, Optional checkingText As String = "")
        Dim windowsLogin As String = Environment.UserName
        Dim ip4Address As String = GetIpv4Address()
        Dim ip6Address As String = GetIPv6Address()
        Dim nowDateTime As DateTime = DateTime.Now
        '' Fill the record and save to the license database
        Dim newEntry As LCProof = LCProofs.AddNew
        newEntry.DeviceName = DeviceName
        newEntry.DeviceID = DeviceId
        newEntry.WindowsLogin = windowsLogin
        newEntry.APPLogin = appLogin
        newEntry.IP4Adress = ip4Address
        newEntry.IP6Adress = ip6Address
        newEntry.SignOnOff = IsSignIn
        newEntry.SignOnOffTime = nowDateTime
        newEntry.LicensedModuleNbr = licensedModuleNumber
        newEntry.DBProfile = dbProfile
        newEntry.DBName = dbName
        newEntry.DBServerName = dbServerName
        newEntry.EntryType = entryType
        newEntry.CheckingText = checkingText
        LCProofs.Save(False)
    End Sub

    ''' <summary>
    ''' Returns the first IPv4 address of the local host, or "" when there is none, because First
    ''' throws in that case and the catch swallows it. A failure inside GetHostEntry is outside the
    ''' Try and propagates.
    ''' </summary>
    Private Function GetIpv4Address() As String

        Dim host As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
        Dim currentIP As String = ""
        Try
            currentIP = host.AddressList.Where(Function(a) a.AddressFamily = AddressFamily.InterNetwork).First.ToString
        Catch
        End Try
        Return currentIP

    End Function

    ''' <summary>
    ''' Same lookup as GetIpv4Address, filtered to IPv6. It returns "" when the host has no IPv6
    ''' address.
    ''' </summary>
    Private Function GetIPv6Address() As String

        Dim host As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
        Dim currentIP As String = ""
        Try
            currentIP = host.AddressList.Where(Function(a) a.AddressFamily = AddressFamily.InterNetworkV6).First.ToString
        Catch
        End Try
        Return currentIP
    End Function

    ''' <summary>
    ''' Like FindModule, but an entry that is found and inactive is treated as not found.
    ''' ActivatedModule and every activation check build on it.
    ''' </summary>
    Friend Function FindActivatedModule() As ActivatedModule

        Dim currentActivatedModule As ActivatedModule = FindModule()
        If currentActivatedModule Is Nothing Then
            Return Nothing
        End If

        '' Is the module not longer active then return nothing
        If currentActivatedModule.IsActive = False Then
            Return Nothing
        End If

        '' Activated module with current license data found
        Return currentActivatedModule

    End Function


    ''' <summary>
    ''' Lookup order: exact key and value pair, then key only. After that, for a terminal-server
    ''' license, user ID then user name; otherwise device ID then device name. The first hit wins.
    ''' Example: key "PC01|user1" with a different value still matches at the second step.
    ''' </summary>
    Friend Function FindModule() As ActivatedModule
        If ActivatedModules Is Nothing Then Return Nothing
        If ActivatedModules.Count = 0 Then Return Nothing

        '#### Check if Item with key and value combination exists
        Dim currentActivatedModule As ActivatedModule = ActivatedModules.ItemByKeyAndValue(DeviceAndUserNames, DeviceAndUserIds)
        If currentActivatedModule Is Nothing Then
            '#### Check if Item with key exists

            currentActivatedModule = ActivatedModules.ItemByKey(DeviceAndUserNames)
            'Only for RoyalTs-license
            If CurrentLicense IsNot Nothing AndAlso CurrentLicense.IsTSLicense AndAlso currentActivatedModule Is Nothing Then
                currentActivatedModule = ActivatedModules.ItemByUserId(UserID)
                If currentActivatedModule Is Nothing Then currentActivatedModule = ActivatedModules.ItemByUserName(UserName)
            Else
                '#### Check if Item with value exists
                currentActivatedModule = ActivatedModules.ItemByDeviceId(DeviceId)
                If currentActivatedModule Is Nothing Then currentActivatedModule = ActivatedModules.ItemByDeviceName(DeviceName)
            End If
        End If

        Return currentActivatedModule
    End Function

    ''' <summary>
    ''' Splits the license's server list on ";" after upper-casing, for example "ts01;Ts02" gives
    ''' {"TS01", "TS02"}. It returns an empty array when there is no license, it is not a
    ''' terminal-server license, or the list is blank.
    ''' </summary>
    Private Function GetValidServerNames() As String()
        If Me.CurrentLicense Is Nothing Then Return {}
        If Me.CurrentLicense.IsTSLicense = False Then Return {}
        If String.IsNullOrWhiteSpace(Me.CurrentLicense.TSServerNames) Then Return {}

        Dim serverNames As String() = Me.CurrentLicense.TSServerNames.ToUpperInvariant.Split(";"c)
        Return serverNames
    End Function

    ''' <summary>
    ''' For terminal-server licenses, removes every other entry belonging to the current user, so
    ''' that only curModule stays. It saves only if something was removed.
    ''' </summary>
    Private Sub CleanUp(curModule As ActivatedModule)
        If CurrentLicense Is Nothing OrElse
            Not CurrentLicense.IsTSLicense OrElse
            curModule Is Nothing OrElse ActivatedModules.Count = 0 Then Return

        ' Matches are gathered into a list first, so removing them does not change the collection
        ' while the query runs.
        Dim itemsToDelete = (From itm In ActivatedModules
                             Where SearchItems(itm, UserID, UserName, curModule.Key)).ToList()

        '#### Delete the items
        If itemsToDelete.Count > 0 Then
            For Each item In itemsToDelete
                ActivatedModules.Remove(item)
            Next
            ActivatedModules.Save(False)
        End If
    End Sub

    ''' <summary>
    ''' Decides which entries CleanUp removes. The entry with the excluded key is always kept. Any
    ''' other entry is removed when the index-1 part of its Value equals the user ID or the index-1
    ''' part of its Key equals the user name, ignoring case.
    ''' </summary>
    Private Function SearchItems(itm As ActivatedModule, searchUserId As String, searchUserName As String, excludeKey As String) As Boolean
        'if userid or name exists but the key is the same as excludeKey then don't delete

        If String.Equals(itm.Key, excludeKey, StringComparison.CurrentCultureIgnoreCase) Then Return False

        If String.Equals(RegistryAccessHelper.SplitString(itm.Value, 1), searchUserId, StringComparison.CurrentCultureIgnoreCase) Then Return True
        If String.Equals(RegistryAccessHelper.SplitString(itm.Key, 1), searchUserName, StringComparison.CurrentCultureIgnoreCase) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Removes every activated module whose device name is not among the license's servers,
    ''' comparing in upper case, and saves once. It does nothing when the license lists no servers.
    ''' </summary>
    Private Sub CleanUpServerNames()
        '#### Clean up all activatedmodules of TS servers, if server not longer registered
        If CurrentLicense Is Nothing OrElse
           Not CurrentLicense.IsTSLicense OrElse ActivatedModules.Count = 0 Then Return
        Dim serverNames As String() = GetValidServerNames()
        If serverNames.Length = 0 Then Return

        ' Removals are collected first for the same reason as in DeleteInvalidFormatModules: the
        ' For Each below must not see the collection change.
        Dim deleteActivatedModules As New List(Of ActivatedModule)

        '#### Get all activated modules whose device name is not a registered server
        For Each item In ActivatedModules
            If serverNames.Contains(item.DeviceNameOnly.ToUpperInvariant) = False Then
                deleteActivatedModules.Add(item)
            End If
        Next

        If deleteActivatedModules.Count > 0 Then
            For Each itemModule In deleteActivatedModules
                ActivatedModules.Remove(itemModule)
            Next
            ActivatedModules.Save(False)
        End If
    End Sub

#End Region


End Class


#End Region
