Imports System.Windows
Imports System.IO.Path
Imports System.IO
Imports System.ComponentModel
Imports Microsoft.Win32
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Core

Public Class LicReaderManager
    Dim _license As LicenseData
    Dim _executionMode As ExecutionMode
    Private _modules As List(Of LicensedModule)
    Private _openedLicensePath As String


    Public ReadOnly Property OpenedLicensePath As String
        Get
            Return Me._openedLicensePath
        End Get
    End Property

    ''' <summary>
    ''' The LicenseData content is read after executing the ReadLicense function.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property License As LicenseData
        Get
            Return _license
        End Get
    End Property


    ''' <summary>
    ''' The ReadLicense function sets this property.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ExecutionMode As ExecutionMode
        Get
            Return _executionMode
        End Get
    End Property

    ''' <summary>
    ''' Read all available modules from currently read license file
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ValidModules As List(Of LicensedModule)
        Get
            If _modules Is Nothing Then
                If _license Is Nothing Then
                    Throw New NullReferenceException("The license has not previoulsy been read.")
                Else
                    _modules = New List(Of LicensedModule)
                    For Each licMod As LicensedModule In Me.License.LicensedModules
                        If licMod.IsValid Then
                            _modules.Add(licMod)
                        End If
                    Next
                End If
            End If
            Return _modules
        End Get
    End Property

    ''' <summary>
    ''' Reads license file content. If the first demo period has expired the method tries to read the newly selected license file.
    ''' The method also checks if the license is valid in the current program version.
    ''' </summary>
    ''' <param name="filePath">Path to the application license file</param>
    ''' <param name="productCode">The three character string that identifies the program.</param>
    ''' <param name="version">Current program version</param>
    Public Overloads Function ReadLicense(ByVal filePath As String, ByVal productCode As String, ByVal version As Single) As ExecutionMode
        Return ReadLicense(filePath, productCode, version, False)
    End Function

    ''' <summary>
    ''' Reads license file content. If the first demo period has expired the method tries to read the newly selected license file.
    ''' The method also checks if the license is valid in the current program version.
    ''' </summary>
    ''' <param name="filePath">Path to the application license file</param>
    ''' <param name="productCode">The three character string that identifies the program.</param>
    ''' <param name="version">Current program version</param>
    ''' <param name="noMsgValidForProgram">In case the license file cannot be read or is not for the current program, an error message will not be shown if this is set ot True (used by the DAB Editor to check if the Write mode should be activated).</param>
    Public Overloads Function ReadLicense(ByVal filePath As String, ByVal productCode As String, ByVal version As Single, noMsgValidForProgram As Boolean) As ExecutionMode
        _license = Nothing
        _modules = Nothing
        _openedLicensePath = Nothing
        _executionMode = ExecutionMode.None

        Try
            _license = LicenseData.ReadLicenseData(filePath)
        Catch ex As Exception
            If Not noMsgValidForProgram Then ShowError(ex.Message, LicReaderStrings.TitleFileError)
            _executionMode = ExecutionMode.ErrorMode
            Return Me.ExecutionMode
        End Try

        _openedLicensePath = filePath

        If Not License.APPCode = productCode Then
            If Not noMsgValidForProgram Then
                ShowError(LicReaderStrings.MsgLicenseNotValidForProgram, LicReaderStrings.TitleLicenseIncompatibility)
            End If
            _executionMode = ExecutionMode.ErrorMode
            Return Me.ExecutionMode
        End If

        Return ReadLicenseMode(filePath, productCode, version)
    End Function

    ''' <summary>
    ''' The WPF windows of ReadLicense are opened from here and from ShowError, so that the checks
    ''' above also run where WPF is missing (Mono compiles a method with a WPF call as a whole).
    ''' </summary>
    Private Function ReadLicenseMode(ByVal filePath As String, ByVal productCode As String, ByVal version As Single) As ExecutionMode
        Dim currentDate As Date = Date.Today

        'Demo license
        If License.IsDemoVersion Then
            Dim valueToReturn As Object = Nothing
            Try
                'Check or first run is available
                valueToReturn = My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\CLSID\{A41E486D-E6F7-4758-B419-311F3DEB8EB2}\" & productCode, "Dvi", Nothing)
            Catch ex As Exception
                _executionMode = ExecutionMode.ErrorMode
                Return Me.ExecutionMode
            End Try

            If valueToReturn Is Nothing Then
                ' No first run registration is found open ErrorMessage mode
                _executionMode = ExecutionMode.ErrorMode
                Return Me.ExecutionMode
            End If

            Dim firstDemoRunDate As Date = Date.Parse(valueToReturn.ToString)

            If firstDemoRunDate.AddDays(License.DemoDays) < currentDate Then
                Dim errControl As New DemoLicenseExpiredWindow(filePath)
                If errControl.ShowDialog = True Then
                    _executionMode = ReadLicense(filePath, productCode, version)
                Else
                    _executionMode = ExecutionMode.ErrorMode
                End If
                Return Me.ExecutionMode
            Else
                ' Demo period is current set execution to DemoMode
                _executionMode = ExecutionMode.DemoMode
                Return Me.ExecutionMode
            End If

        Else
            'Subscription license
            If License.IsSubscription Then
                'License is current if subsctiption period is valid
                If currentDate <= License.ValidTo.Value Then
                    If (License.ValidTo.Value - currentDate).Days <= 40 Then
                        MessageBox.Show(String.Format(LicReaderStrings.MsgLicenseExpiresIn, (License.ValidTo.Value - currentDate).Days), LicReaderStrings.TitleLicenseInformation, MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If
                    _executionMode = ExecutionMode.NormalMode
                    Return Me.ExecutionMode

                    'The subscription is expired check the app extension valid to date
                ElseIf currentDate <= License.ValidTo.Value.AddDays(License.APPExtensionDays) Then
                    MessageBox.Show(String.Format(LicReaderStrings.MsgLicenseExpiredApplicationWillRunUntil, License.ValidTo.Value.AddDays(License.APPExtensionDays).ToString("dd.MM.yyyy")), LicReaderStrings.TitleLicenseExtensionPeriod, MessageBoxButton.OK, MessageBoxImage.Warning)
                    _executionMode = ExecutionMode.NormalMode
                    Return Me.ExecutionMode
                Else
                    Dim errControl As New ErrorMessageWindow()
                    errControl.DataContext = New ErrorMessageViewModel(LicReaderStrings.MsgLicenseExpired, LicReaderStrings.TitleLicenseExpired, Me)
                    errControl.ShowDialog()

                    MessageBox.Show(LicReaderStrings.MsgLicExpiredViewOnlyExecution, LicReaderStrings.TitleLicenseExpired, MessageBoxButton.OK, MessageBoxImage.Warning)
                    _executionMode = ExecutionMode.ReadOnlyMode
                    Return Me.ExecutionMode
                End If

            Else
                'Full license need to check lic version

                Dim result As Boolean = version >= License.VersionFrom AndAlso version <= License.VersionTo
                If result Then
                    _executionMode = ExecutionMode.NormalMode
                    Return Me.ExecutionMode
                Else
                    Dim errControl As New ErrorMessageWindow()
                    errControl.DataContext = New ErrorMessageViewModel(LicReaderStrings.MsgIncorrectVersionForLicense, LicReaderStrings.TitleIncorretVersion, Me)
                    errControl.ShowDialog()
                    MessageBox.Show(LicReaderStrings.MsgVersionNotSupportedReadOnlyExecution, LicReaderStrings.TitleIncorretVersion, MessageBoxButton.OK, MessageBoxImage.Warning)
                    _executionMode = ExecutionMode.ReadOnlyMode
                    Return Me.ExecutionMode
                End If
            End If
        End If
        Return Me.ExecutionMode
    End Function

    Private Shared Sub ShowError(ByVal message As String, ByVal title As String)
        MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

End Class
