' Backs a dialog that lists the modules activated for this device and user. From it the user can
' activate a free module, deactivate a selected one, save or discard pending changes, or replace
' the license file. The constructor copies the device identity and the current module state from
' the license check manager, then builds the free-license list and the deletion total. Both are
' rebuilt after a deactivation and whenever DeviceName or DeviceId changes. Activation and
' deactivation only edit the manager's in-memory collections; SaveChanges or TrySave write those
' edits, and Cancel drops them. Each command that closes the window sets DialogResult first.
Imports Ixtelix.Data
Imports Ixtelix.Data.Encryption
Imports Ixtelix.LicReader
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Ixtelix.Windows.Controls.Core
Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Changing DeviceName or DeviceId through its setter also rebuilds FreeLicenses and
''' SumDeletedModules before PropertyChanged is raised, so bound views see consistent numbers.
''' </summary>
Public Class ActivatedLicensesViewModel
    Implements INotifyPropertyChanged

#Region "Field"
    Private _deviceName As String
    Private _deviceId As String
    Private _deviceAndUserNames As String
    Private _deviceAndUserIds As String
    Private _selActivatedModule As ActivatedModule
    Private _allModules As ActivatedModules
    Private _freeLicenses As ObservableCollection(Of FreeLicense)
    Private _dialogResult As ActivatedLicensesDialogResult
    ''' <summary>
    ''' True while this device and user hold an active module. ActivateLicenseCommand stays disabled
    ''' while it is set, and DeactivateLicense clears it.
    ''' </summary>
    Private _isActivate As Boolean
    ''' <summary>
    ''' Activation count stored in the third part of this device's module code. It is raised by one
    ''' on the first activation of an existing entry and is 1 for a new entry.
    ''' </summary>
    Private _countOfActiveModule As Integer
    ''' <summary>
    ''' Plain module code of the last activation attempt. It falls back to the old activated
    ''' module's code or an empty string when nothing is active.
    ''' </summary>
    Private _CurrentCode As String
    Private _adminMode As Boolean
    Private _licDeletionLimit As Integer
    ''' <summary>
    ''' Running total of deactivations, compared with the license's deletion limit to decide whether
    ''' DeactivateLicense needs a password.
    ''' </summary>
    Private _sumDeletedModules As Integer = 0
    ''' <summary>
    ''' Starts True so that the first activation of an existing entry adds one to its count;
    ''' ActivateLicense then clears it, so the count rises at most once per instance.
    ''' </summary>
    Private IsSaved As Boolean

    Private _LicCheckManager As LicCheckManager
    Private _LicReaderManager As LicReaderManager
    Private _IsViewOnly As Boolean
    ''' <summary>
    ''' When True, the activate, deactivate and save commands are disabled, and OpenNewLicense skips
    ''' the ownership check and discards pending changes instead of deregistering.
    ''' </summary>
    Private _AllowOnlyOpenNewLicense As Boolean
    Private _ActivableModules As List(Of LicensedModule)

    Private _ActivateLicense As ICommand
    Private _DeactivateLicense As ICommand
    Private _CancelCommand As ICommand
    Private _SaveChangesCommand As ICommand
    Private _OpenNewLicenseCommand As ICommand

#End Region ' Field

#Region "Constructor"

    ''' <summary>
    ''' The first three arguments are required. adminMode skips the deletion-limit password,
    ''' isViewOnly disables OpenNewLicenseCommand, and allowOnlyOpenNewLicense leaves only opening a
    ''' license and cancelling available.
    ''' </summary>
    Public Sub New(ByVal activableModules As List(Of LicensedModule), ByVal licCheckMg As LicCheckManager, ByVal licReaderMg As LicReaderManager, Optional ByVal adminMode As Boolean = False, Optional ByVal isViewOnly As Boolean = False, Optional ByVal allowOnlyOpenNewLicense As Boolean = False)

        If activableModules Is Nothing Then Throw New ArgumentNullException("activableModules")
        If licCheckMg Is Nothing Then Throw New ArgumentNullException("licCheckMg")
        If licReaderMg Is Nothing Then Throw New ArgumentNullException("licReaderMg")

        _ActivableModules = activableModules
        _LicCheckManager = licCheckMg
        _LicReaderManager = licReaderMg
        _IsViewOnly = isViewOnly
        _AllowOnlyOpenNewLicense = allowOnlyOpenNewLicense

        ' Fields are written directly instead of through the setters, so OnPropertyChanged does
        ' not rebuild the lists before the manager's collections are in place.
        _deviceAndUserNames = Me.LicCheckManager.DeviceAndUserNames
        _deviceAndUserIds = Me.LicCheckManager.DeviceAndUserIds
        _deviceName = Me.LicCheckManager.DeviceName
        _deviceId = Me.LicCheckManager.DeviceId
        _adminMode = adminMode

        ' TotalDeletedModules reads AllModules, which wraps the manager's activated collection, so
        ' it must run after _LicCheckManager is assigned.
        _licDeletionLimit = LicReaderManager.License.LicDeletionLimit
        TotalDeletedModules()

        ' Marks the starting state as saved, so the first activation of an existing device entry
        ' raises its count.
        IsSaved = True
        'If exist the activated module, set the isactivate value
        If Me.LicCheckManager.ActivatedModule IsNot Nothing Then
            _isActivate = Me.LicCheckManager.ActivatedModule.IsActive
            _countOfActiveModule = Me.LicCheckManager.ActivatedModule.CountOfActivedModule
            _CurrentCode = Me.LicCheckManager.ActivatedModule.Code
        Else
            _isActivate = False
            _countOfActiveModule = 0
            ' With no active module, the code of the previously activated module is kept for
            ' display; with neither, the code is empty.
            If Me.LicCheckManager.OldActivatedModule IsNot Nothing Then
                _CurrentCode = Me.LicCheckManager.OldActivatedModule.Code
            Else
                _CurrentCode = ""
            End If
        End If

        ' Runs last because it needs ActivableModules and the manager's activated collection to
        ' count used quantities.
        RefreshFreeLicenses()

    End Sub

#End Region 'Constructor

#Region "Property"

    Public Property DeviceAndUserNames As String
        Get
            Return _deviceAndUserNames
        End Get
        Set(value As String)
            ' Object.Equals tolerates Nothing on either side, so assigning the same value or
            ' Nothing twice raises no event. The other setters follow the same guard.
            If Object.Equals(value, _deviceAndUserNames) = False Then
                _deviceAndUserNames = value
                Me.OnPropertyChanged("DeviceAndUserNames")
            End If
        End Set
    End Property

    Public Property DeviceAndUserIds As String
        Get
            Return _deviceAndUserIds
        End Get
        Set(value As String)

            If (Object.Equals(_deviceAndUserIds, value) = False) Then
                _deviceAndUserIds = value
                Me.OnPropertyChanged("DeviceAndUserIds")
            End If
        End Set
    End Property

    Public Property DeviceName As String
        Get
            Return _deviceName
        End Get
        Set(value As String)
            If Object.Equals(value, _deviceName) = False Then
                _deviceName = value
                Me.OnPropertyChanged("DeviceName")
            End If
        End Set
    End Property

    Public Property DeviceId As String
        Get
            Return _deviceId
        End Get
        Set(value As String)
            If Object.Equals(value, _deviceId) = False Then
                _deviceId = value
                Me.OnPropertyChanged("DeviceId")
            End If
        End Set
    End Property

    Public Property IsActivate As Boolean
        Get
            Return _isActivate
        End Get
        Set(value As Boolean)
            If value <> _isActivate Then
                _isActivate = value
                Me.OnPropertyChanged("IsActivate")
            End If
        End Set
    End Property

    Property CountOfActivedModule As Integer
        Get
            Return _countOfActiveModule

        End Get
        Set(value As Integer)
            ' Compares against the property getter, which returns the field, so an unchanged count
            ' raises no event.
            If value <> CountOfActivedModule Then
                _countOfActiveModule = value
                Me.OnPropertyChanged("CountOfActivedModule")
            End If
        End Set
    End Property


    Property AdminMode As Boolean
        Get
            Return _adminMode
        End Get
        Set(value As Boolean)
            If value <> _adminMode Then
                _adminMode = value
                Me.OnPropertyChanged("AdminMode")
            End If
        End Set
    End Property

    Public Property FreeLicenses As ObservableCollection(Of FreeLicense)
        Get
            ' Created on first read, so this getter never returns Nothing and bindings always get
            ' a collection.
            If _freeLicenses Is Nothing Then
                _freeLicenses = New ObservableCollection(Of FreeLicense)
            End If
            Return _freeLicenses
        End Get
        Set(value As ObservableCollection(Of FreeLicense))
            ' Replacing the collection raises PropertyChanged for the property; changes to its
            ' contents are notified by the ObservableCollection itself.
            If Object.Equals(value, _freeLicenses) = False Then
                _freeLicenses = value
                Me.OnPropertyChanged("FreeLicenses")
            End If
        End Set
    End Property

    Public ReadOnly Property LicCheckManager As LicCheckManager
        Get
            Return _LicCheckManager
        End Get
    End Property

    Public ReadOnly Property LicReaderManager As LicReaderManager
        Get
            Return _LicReaderManager
        End Get
    End Property

    Private ReadOnly Property IsViewOnly As Boolean
        Get
            Return _IsViewOnly
        End Get
    End Property

    Public ReadOnly Property AllowOnlyOpenNewLicense As Boolean
        Get
            Return _AllowOnlyOpenNewLicense
        End Get
    End Property

    ''' <summary>
    ''' Keeps its default until Cancel, SaveChanges, OpenNewLicense or a Yes/No answer in TrySave
    ''' assigns it.
    ''' </summary>
    Public ReadOnly Property DialogResult As ActivatedLicensesDialogResult
        Get
            Return _dialogResult
        End Get
    End Property

    Public ReadOnly Property ActivableModules As List(Of LicensedModule)
        Get
            Return _ActivableModules
        End Get
    End Property

    Public Property SelActivatedModule As ActivatedModule
        Get
            Return _selActivatedModule
        End Get
        Set(value As ActivatedModule)

            If Object.Equals(_selActivatedModule, value) = False Then
                _selActivatedModule = value
                OnPropertyChanged("SelActivatedModule")
            End If
        End Set
    End Property

    Public ReadOnly Property AllModules As ActivatedModules
        Get
            If _allModules Is Nothing Then
                ' Built on first access from the manager and its activated modules, then cached
                ' for the life of this view model.
                _allModules = New ActivatedModules(LicCheckManager, Function() LicCheckManager.ActivatedModules, LicCheckManager.ActivatedModules)
            End If
            Return _allModules
        End Get
    End Property

    Public ReadOnly Property IsLicErasable As Boolean
        Get
            Return LicReaderManager.License.IsLicErasable
        End Get
    End Property

    Public ReadOnly Property LicDeletionLimit As Integer
        Get
            Return LicReaderManager.License.LicDeletionLimit
        End Get
    End Property

    ''' <summary>
    ''' The setter raises PropertyChanged on every change, so the step-by-step updates in
    ''' TotalDeletedModules each notify the view.
    ''' </summary>
    Public Property SumDeletedModules As Integer
        Get
            Return _sumDeletedModules

        End Get
        Set(value As Integer)
            If value <> SumDeletedModules Then
                _sumDeletedModules = value
                Me.OnPropertyChanged("SumDeletedModules")
            End If
        End Set
    End Property

#End Region  'Property

#Region "Method"
    ''' <summary>
    ''' Rebuilds one FreeLicense per activable module. UsedQuantity is the number of activated
    ''' entries with that module's code minus the inactive ones, i.e. the active entries. Example:
    ''' three entries with code A, one of them inactive, gives UsedQuantity 3 - 1 = 2; entries with
    ''' other codes are ignored.
    ''' </summary>
    Private Sub RefreshFreeLicenses()
        If (FreeLicenses Is Nothing) Then
            _freeLicenses = New ObservableCollection(Of FreeLicense)()
        End If
        ' Clearing keeps the same instance that the view is bound to, but any IsSelected state on
        ' the old items is lost.
        FreeLicenses.Clear()

        If ActivableModules Is Nothing OrElse ActivableModules.Count = 0 Then Exit Sub

        ' Without an activated collection, nothing can be in use, so every module starts with
        ' UsedQuantity 0.
        If Me.LicCheckManager Is Nothing OrElse Me.LicCheckManager.ActivatedModules Is Nothing Then
            'Load all activable modules
            For Each elem In ActivableModules
                FreeLicenses.Add(New FreeLicense(elem) With {.UsedQuantity = 0})
            Next
        Else
            With Me.LicCheckManager.ActivatedModules
                For Each elem In ActivableModules

                    Dim tmp As New FreeLicense(elem)
                    Dim nrDeactivated = .Where(Function(e) e IsNot Nothing AndAlso e.IsActive = False AndAlso e.CodeOnly = elem.Code).Count
                    Dim nrAll = .Where(Function(e) e IsNot Nothing AndAlso e.CodeOnly = elem.Code).Count
                    ' Math.Max keeps the value at 0 or above even if the two counts disagree.
                    tmp.UsedQuantity = Math.Max(0, nrAll - nrDeactivated)

                    FreeLicenses.Add(tmp)


                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' Asks what to do with pending changes before closing. It returns False when nothing is
    ''' pending or the user picks Yes (save) or No (discard). It returns True when the user picks
    ''' Cancel or dismisses the box.
    ''' </summary>
    Public Function TrySave() As Boolean
        Dim bMa As Boolean = Me.LicCheckManager IsNot Nothing AndAlso Me.LicCheckManager.ActivatedModules IsNot Nothing
        Dim bReg As Boolean = Me.LicCheckManager IsNot Nothing AndAlso Me.LicCheckManager.RegisteredLicenses IsNot Nothing


        ' Only when neither collection exists or has changes does it return without asking.
        If bMa = False OrElse Me.LicCheckManager.ActivatedModules.HasChanges = False Then
            If bReg = False OrElse Me.LicCheckManager.RegisteredLicenses.HasChanges = False Then
                Return False
            End If
        End If

        ' The message lists which collections have unsaved changes, then ends with the save
        ' question.
        Dim strMsgCpt = LicenseCheckManagerStrings.MsgCancel01NonSavedChanges & vbNewLine

        If Me.LicCheckManager.RegisteredLicenses.HasChanges = True Then
            strMsgCpt += LicenseCheckManagerStrings.MsgCancel02NonSavedChanges & vbNewLine
        End If
        If Me.LicCheckManager.ActivatedModules.HasChanges = True Then
            strMsgCpt += LicenseCheckManagerStrings.MsgCancel03NonSavedChanges & vbNewLine
        End If

        strMsgCpt += LicenseCheckManagerStrings.MsgCancel05NonSavedChanges
        Dim strTitle As String = LicenseCheckManagerStrings.TitleUnsavedChanges

        Dim res = MessageBox.Show(strMsgCpt, strTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
        Select Case res
            Case MessageBoxResult.Yes
                ' Both collections are saved, and DialogResult records the choice for the caller.
                Me.LicCheckManager.ActivatedModules.Save(False)
                Me.LicCheckManager.RegisteredLicenses.Save(False)

                _dialogResult = ActivatedLicensesDialogResult.Save
                Return False
            Case MessageBoxResult.No
                Me.LicCheckManager.ActivatedModules.Cancel()
                Me.LicCheckManager.RegisteredLicenses.Cancel()

                _dialogResult = ActivatedLicensesDialogResult.Cancel
                Return False
            Case MessageBoxResult.Cancel
                Return True
            Case Else
                Return True

        End Select
    End Function

    ''' <summary>
    ''' Adds every module's activation count, then subtracts one for each active module, because its
    ''' current activation is not a deletion. Example: counts 3 (active) and 2 (inactive) give 3 + 2
    ''' - 1 = 4.
    ''' </summary>
    Public Sub TotalDeletedModules()
        SumDeletedModules = 0
        For Each [module] In AllModules

            'sum the activation number of each module
            SumDeletedModules += [module].CountOfActivedModule
            'subtract the active modules (the active module doesn t count as deleted)
            If [module].IsActive = True Then

                SumDeletedModules -= 1

            End If

        Next
    End Sub

#Region "Method Command"
    ''' <summary>
    ''' Enabled only outside open-only mode, while no module is active for this device, and when a
    ''' free license is selected.
    ''' </summary>
    Public ReadOnly Property ActivateLicenseCommand As ICommand
        Get
            If _ActivateLicense Is Nothing Then
                _ActivateLicense = New RelayCommand(AddressOf ActivateLicense,
                                         Function()

                                             If AllowOnlyOpenNewLicense = True Then
                                                 Return False
                                             End If

                                             If IsActivate = True Then Return False
                                             Return FreeLicenses.Where(Function(elem) elem.IsSelected).FirstOrDefault IsNot Nothing
                                         End Function)
            End If
            Return _ActivateLicense
        End Get
    End Property


    ''' <summary>
    ''' Activates the first selected free license. It checks the remaining quantity and, for a TS
    ''' license, the device name. It then either adds a new entry for this device or rewrites the
    ''' existing entry's code as module code, True and count.
    ''' </summary>
    Private Sub ActivateLicense()
        Dim nextLic = FreeLicenses.Where(Function(elem) elem.IsSelected).FirstOrDefault
        If nextLic Is Nothing Then Exit Sub

        ' An exhausted quota shows the user quantity and module code and leaves everything
        ' unchanged.
        If nextLic.AvailableQuantity <= 0 Then
            MessageBox.Show(String.Format(LicenseCheckManagerStrings.MsgMaxModuleActivation, nextLic.LicensedModule.UserQuantity, nextLic.LicensedModule.Code), LicenseCheckManagerStrings.TitleMaxQuantityActivations, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        Else
            'check if it is a TS licence
            If LicReaderManager.License.IsTSLicense = True AndAlso LicReaderManager.License.TSServerNames.ToUpperInvariant.Contains(_deviceName.ToUpperInvariant) = False Then
                ' Both strings are upper-cased and matched as a substring, so a device name
                ' contained anywhere in the server names list passes.
                MessageBox.Show(LicenseCheckManagerStrings.MsgInvalidAddModule, LicenseCheckManagerStrings.TitleInValidDevice, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If


            _CurrentCode = nextLic.LicensedModule.Code.ToString()

            'Activate license
            If IsActivate = False AndAlso String.Equals(_CurrentCode, "") = False Then
                ' Set before the code is built, so its second part reads True.
                IsActivate = True
                'Find the device by Id in the Activate Module
                Dim existingDevice As ActivatedModule

                ' The manager looks up this device's existing entry; Nothing means a new entry is
                ' needed.
                existingDevice = Me.LicCheckManager.FindModule()

                If existingDevice Is Nothing Then
                    'adding the complete activated module
                    CountOfActivedModule = 1

                    ' The key and value hold the combined device and user names and ids, and the
                    ' code joins the module code, True and 1.
                    Dim mod1 As New ActivatedModule()
                    mod1.Key = DeviceAndUserNames
                    mod1.Value = DeviceAndUserIds
                    mod1.Code = RegistryAccessHelper.ConcatString(New String() {nextLic.LicensedModule.Code.ToString, IsActivate.ToString, CountOfActivedModule.ToString})
                    Me.LicCheckManager.ActivatedModules.Add(mod1)

                Else

                    'if the license is saved increase the countOfActivatedModule
                    'Update the code of the existing module.
                    If IsSaved = True Then
                        ' Example: an entry with count 2 becomes 3 on the first activation here. A
                        ' later activation in the same instance reuses the current count.
                        CountOfActivedModule = existingDevice.CountOfActivedModule + 1
                        IsSaved = False
                    End If

                    existingDevice.Code = RegistryAccessHelper.ConcatString(New String() {nextLic.LicensedModule.Code.ToString, IsActivate.ToString, CountOfActivedModule.ToString})

                End If

                ' Refreshes the collection so the view shows the new or rewritten entry.
                Me.LicCheckManager.ActivatedModules.Refresh()
            End If

        End If

        ' Runs after the activation block. It raises the displayed usage directly instead of
        ' recounting, and clearing IsSelected disables the command until another license is
        ' picked.
        nextLic.UsedQuantity += 1
        nextLic.IsSelected = False
    End Sub


    ''' <summary>
    ''' Enabled only outside open-only mode and when the selected entry is active.
    ''' </summary>
    Public ReadOnly Property DeactivateLicenseCommand As ICommand
        Get
            If _DeactivateLicense Is Nothing Then
                _DeactivateLicense = New RelayCommand(AddressOf DeactivateLicense,
                                         Function()

                                             If AllowOnlyOpenNewLicense = True Then
                                                 Return False
                                             End If

                                             If SelActivatedModule Is Nothing Then
                                                 Return False
                                             End If
                                             If SelActivatedModule.IsActive = False Then
                                                 Return False
                                             End If

                                             Return True
                                         End Function)
            End If
            Return _DeactivateLicense
        End Get
    End Property


    ''' <summary>
    ''' Marks the selected entry inactive by rewriting the second part of its code while keeping the
    ''' module code and count. Example: A, True, 3 becomes A, False, 3, and the deletion total rises
    ''' by one.
    ''' </summary>
    Private Sub DeactivateLicense()
        If SelActivatedModule Is Nothing Then Exit Sub

        ' Example: limit 5 and total 5 require the password, unless in admin mode or the license
        ' is not erasable. A failed or cancelled prompt leaves the entry active.
        If AdminMode = False AndAlso IsLicErasable = True AndAlso Me.SumDeletedModules >= LicDeletionLimit Then
            Dim pwdVM As New Ixtelix.LicenseCheckManager.PasswordRequestViewModel(True)
            Dim wnd As New Ixtelix.LicenseCheckManager.PasswordRequestWindow()

            wnd.DataContext = pwdVM
            wnd.ShowDialog()

            If pwdVM.Success = False Then
                Exit Sub
            End If

        End If

        ' Clears the dialog's own active flag whichever row is selected, which re-enables
        ' ActivateLicenseCommand.
        IsActivate = False

        SelActivatedModule.Code = RegistryAccessHelper.ConcatString(New String() {RegistryAccessHelper.SplitString(SelActivatedModule.Code, 0), IsActivate.ToString, RegistryAccessHelper.SplitString(SelActivatedModule.Code, 2)})

        ' Refresh the collection first, then recount used quantities and deletions from its new
        ' state.
        Me.LicCheckManager.ActivatedModules.Refresh()
        RefreshFreeLicenses()
        TotalDeletedModules()
    End Sub

    Public ReadOnly Property CancelCommand As ICommand
        Get
            If _CancelCommand Is Nothing Then
                ' Always enabled, so the dialog can be left in any mode.
                _CancelCommand = New RelayCommand(Of Window)(AddressOf Cancel, Function() True)
            End If
            Return _CancelCommand
        End Get
    End Property

    ''' <summary>
    ''' Closes the window, after confirming the discard of pending changes when there are any.
    ''' Discarding calls Cancel on both collections.
    ''' </summary>
    Private Sub Cancel(ByVal win As Window)
        If Me.LicCheckManager Is Nothing Then
            _dialogResult = ActivatedLicensesDialogResult.Cancel
            win.Close()
            Exit Sub
        End If

        If Me.LicCheckManager.ActivatedModules.HasChanges = True OrElse Me.LicCheckManager.RegisteredLicenses.HasChanges = True Then
            Dim strMsgCpt = LicenseCheckManagerStrings.MsgCancel01NonSavedChanges & vbNewLine

            If Me.LicCheckManager.RegisteredLicenses.HasChanges = True Then
                strMsgCpt += LicenseCheckManagerStrings.MsgCancel02NonSavedChanges & vbNewLine
            End If
            If Me.LicCheckManager.ActivatedModules.HasChanges = True Then
                strMsgCpt += LicenseCheckManagerStrings.MsgCancel03NonSavedChanges & vbNewLine
            End If

            strMsgCpt += LicenseCheckManagerStrings.MsgCancel04NonSavedChanges
            Dim strTitle As String = LicenseCheckManagerStrings.TitleDiscardChanges

            ' Any answer other than Yes keeps the window open and the changes pending.
            If MessageBox.Show(strMsgCpt, strTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning) <> MessageBoxResult.Yes Then
                Exit Sub
            End If

            Me.LicCheckManager.ActivatedModules.Cancel()
            Me.LicCheckManager.RegisteredLicenses.Cancel()

        End If

        _dialogResult = ActivatedLicensesDialogResult.Cancel
        win.Close()

    End Sub

    Public ReadOnly Property SaveChangesCommand As ICommand
        Get
            If _SaveChangesCommand Is Nothing Then
                _SaveChangesCommand = New RelayCommand(Of Window)(AddressOf SaveChanges, Function() CanSaveChanges())
            End If
            Return _SaveChangesCommand
        End Get
    End Property

    ''' <summary>
    ''' Enabled only outside open-only mode and when either collection has pending changes.
    ''' </summary>
    Private Function CanSaveChanges() As Boolean

        If AllowOnlyOpenNewLicense = True Then
            Return False
        End If


        Return Me.LicCheckManager.ActivatedModules.HasChanges OrElse Me.LicCheckManager.RegisteredLicenses.HasChanges
    End Function

    ''' <summary>
    ''' Saves both collections without confirmation, skipping any that is Nothing, then records Save
    ''' and closes.
    ''' </summary>
    Private Sub SaveChanges(ByVal win As Window)

        If Me.LicCheckManager IsNot Nothing Then
            If Me.LicCheckManager.ActivatedModules IsNot Nothing Then
                Me.LicCheckManager.ActivatedModules.Save(False)
            End If
            If Me.LicCheckManager.RegisteredLicenses IsNot Nothing Then
                Me.LicCheckManager.RegisteredLicenses.Save(False)
            End If
        End If

        _dialogResult = ActivatedLicensesDialogResult.Save
        win.Close()

    End Sub

    Public ReadOnly Property OpenNewLicenseCommand As ICommand
        Get
            If _OpenNewLicenseCommand Is Nothing Then
                _OpenNewLicenseCommand = New RelayCommand(Of Window)(AddressOf OpenNewLicense, Function() OpenNewLicensePermitted())
            End If
            Return _OpenNewLicenseCommand
        End Get
    End Property

    ''' <summary>
    ''' Lets the user pick a .lic file and validates it: readable, same application code, non-empty
    ''' customer key and reference number, and, unless in open-only mode, same license or customer,
    ''' a demo license or a correct password. It then copies the file over the opened license path
    ''' and updates the registrations.
    ''' </summary>
    Private Sub OpenNewLicense(win As Window)

        ' The copy target is required up front; without it the method throws instead of showing a
        ' message.
        If String.IsNullOrWhiteSpace(LicReaderManager.OpenedLicensePath) = True Then
            Throw New ArgumentNullException(LicenseCheckManagerStrings.MsgOpenedLicensePathMissing)
        End If

        ' Starts in the Documents folder unless a remembered folder still exists.
        Dim lastOpenedPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim op As New OpenFileDialog
        If String.IsNullOrWhiteSpace(My.Settings.LastOpenedNewLicensePath) = False AndAlso Directory.Exists(My.Settings.LastOpenedNewLicensePath) = True Then
            lastOpenedPath = My.Settings.LastOpenedNewLicensePath
        End If
        op.Title = LicenseCheckManagerStrings.TitleOpenLicenseFile
        op.Filter = "License File (*.lic)|*.lic"
        op.FilterIndex = 0
        op.DefaultExt = ".lic"
        op.CheckFileExists = True
        op.InitialDirectory = lastOpenedPath

        Dim stPath As String = ""

        If op.ShowDialog <> True Then Exit Sub

        stPath = op.FileName
        ' The folder is remembered as soon as a file is chosen, even if the file is rejected
        ' later.
        My.Settings.LastOpenedNewLicensePath = Path.GetDirectoryName(stPath)
        My.Settings.Save()

        If File.Exists(stPath) = False Then Exit Sub

        Dim newLicData As LicenseData = Nothing
        'first read the license data
        Try
            ' Any read failure is shown to the user and ends the method, so newLicData is not
            ' Nothing below.
            newLicData = LicReader.LicenseData.ReadLicenseData(stPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, LicenseCheckManagerStrings.TitleLicenseReadingFailed, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

        'Check the application code 
        If String.Equals(LicReaderManager.License.APPCode, newLicData.APPCode, StringComparison.CurrentCultureIgnoreCase) = False Then
            ' Application codes are compared without regard to case.
            MessageBox.Show(LicenseCheckManagerStrings.MsgLicenseNotValidForProgram, LicenseCheckManagerStrings.TitleLicenseIncompatibility, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        'Check if the customer identifier of the new license is present
        If newLicData.CustKey = Guid.Empty Then
            ' An empty Guid means the file carries no customer key.
            MessageBox.Show(LicenseCheckManagerStrings.MsgLicenseMissingCustomerIdentifier, LicenseCheckManagerStrings.TitleLicenseMissingCustomerId, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        'Check if the license id of the new license is present
        If newLicData.LicenseRefNumber = Guid.Empty Then
            MessageBox.Show(LicenseCheckManagerStrings.MsgLicenseMissingReferenceNumber, LicenseCheckManagerStrings.TitleLicenseMissingReferenceNumber, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        If AllowOnlyOpenNewLicense = False Then
            ' Only the first registered license is compared with the new file.
            Dim regLic = Me.LicCheckManager.RegisteredLicenses.Item(0)

            'Check the license reference number (LicenseId in License Administration tool).
            Dim newLicIdAndCurLicIdMatch As Boolean = String.Equals(newLicData.LicenseRefNumber.ToString, regLic.LicenseRefNumber, StringComparison.CurrentCultureIgnoreCase)
            Dim newCustIdAndCurCustIdMatch As Boolean = String.Equals(newLicData.CustKey.ToString, regLic.DecryptedCustKey, StringComparison.CurrentCultureIgnoreCase)
            Dim isDemoLicense As Boolean = regLic.DecryptedIsDemo
            ' A new license is accepted if its reference number or customer key matches, or if the
            ' current license is a demo. In the other branch the customer never matches, so the
            ' notice always appears before the password request.
            If newLicIdAndCurLicIdMatch OrElse newCustIdAndCurCustIdMatch OrElse isDemoLicense Then
                'new license id matches current license id or new customer matches the registered customer or the current license is a demo license -> OK
            Else
                'new license has a different license reference number and a different customer
                If newCustIdAndCurCustIdMatch = False Then
                    MessageBox.Show(LicenseCheckManagerStrings.MsgNewLicenseWithDifferentCustomer, LicenseCheckManagerStrings.TitleDifferentCustomerForLicense, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
                If LicCheckManager.RequestPassword() = False Then
                    Exit Sub
                End If
            End If
        End If

        Try
            If String.Equals(stPath, LicReaderManager.OpenedLicensePath, StringComparison.CurrentCultureIgnoreCase) = False Then
                ' The file is overwritten in place unless the user picked the currently opened
                ' file itself.
                File.Copy(stPath, LicReaderManager.OpenedLicensePath, True)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, LicenseCheckManagerStrings.TitleLicenseCopyingFailed, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

        ' Open-only mode discards pending edits. Otherwise every activation and registration is
        ' dropped and both collections are saved, so the removal is written before the restart.
        If AllowOnlyOpenNewLicense = True Then
            Me.LicCheckManager.ActivatedModules.Cancel()
            Me.LicCheckManager.RegisteredLicenses.Cancel()
        Else
            Me.LicCheckManager.DeregisterAllActivatedModulesAndRegisteredLicenses()
            Me.LicCheckManager.ActivatedModules.Save(False)
            Me.LicCheckManager.RegisteredLicenses.Save(False)
        End If

        ' The new license takes effect only after a restart; the dialog closes with the
        ' OpenNewLicense result.
        MessageBox.Show(LicenseCheckManagerStrings.MsgApplicationNeedsRestartToApplyLicense, LicenseCheckManagerStrings.TitleNewLicenseRegistered, MessageBoxButton.OK, MessageBoxImage.Information)
        _dialogResult = ActivatedLicensesDialogResult.OpenNewLicense
        win.Close()
    End Sub

#End Region 'Method Command

#End Region  'Method

#Region "INotifyPropertyChanged"

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' DeviceName and DeviceId feed the used-quantity and deletion counts, so those are recomputed
    ''' before listeners are notified.
    ''' </summary>
    Private Sub OnPropertyChanged(propertyName As String)
        Select Case propertyName
            Case "DeviceName", "DeviceId"
                RefreshFreeLicenses()
                TotalDeletedModules()
        End Select
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region 'INotifyPropertyChanged

    ''' <summary>
    ''' View-only mode is the only case that blocks opening a new license.
    ''' </summary>
    Private Function OpenNewLicensePermitted() As Boolean

        If IsViewOnly = True Then
            Return False
        End If

        Return True
    End Function

End Class
