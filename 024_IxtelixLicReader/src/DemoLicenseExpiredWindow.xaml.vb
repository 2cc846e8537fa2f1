Imports System.Windows
Imports System.ComponentModel
Imports Ixtelix.Windows.Tools
Imports Microsoft.Win32
Imports System.IO

''' <summary>
''' Window that receives the path of the current license file at construction. Picking a replacement
''' file copies it over that path and ends with DialogResult True. The OK button ends with False.
''' </summary>
Public Class DemoLicenseExpiredWindow
    ''' <summary>
    ''' Assigned before InitializeComponent so it is already set while the window initializes. It is
    ''' the target of the copy in cmdOpenNewLicense_Click.
    ''' </summary>
    Private _openedLicensePath As String

    Public Sub New(ByVal filePath As String)
        _openedLicensePath = filePath
        InitializeComponent()
    End Sub

    Public ReadOnly Property OpenedLicensePath As String
        Get
            Return _openedLicensePath
        End Get
    End Property

    Private Sub cmdOpenNewLicense_Click(sender As Object, e As RoutedEventArgs)
        Dim defaultDir As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim dlg As New OpenFileDialog

        ' The last used folder replaces the Documents folder only when it is not blank and still
        ' exists on disk.
        If Not String.IsNullOrWhiteSpace(My.Settings.LastOpenedLicensePath) AndAlso IO.Directory.Exists(My.Settings.LastOpenedLicensePath) Then
            defaultDir = My.Settings.LastOpenedLicensePath
        End If

        dlg.Title = LicReaderStrings.TitleOpenLicenseFile
        dlg.Filter = LicReaderStrings.ODlgFilterLicenseFile & " (*.lic)|*.lic"
        dlg.FilterIndex = 0
        dlg.DefaultExt = ".lic"
        dlg.CheckFileExists = True
        dlg.InitialDirectory = defaultDir

        Dim selectedFilePath As String = ""

        ' ShowDialog returns a nullable Boolean. Only True passes this test, because Nothing =
        ' False yields Nothing and If treats that as not true.
        If Not dlg.ShowDialog = False Then
            selectedFilePath = dlg.FileName
            ' The folder is remembered and saved before the copy, so it is kept even if the copy
            ' fails.
            My.Settings.LastOpenedLicensePath = System.IO.Path.GetDirectoryName(selectedFilePath)
            My.Settings.Save()
            'Copy the selected file to the original destination
            Try
                ' Overwrite is True, so the existing license at the original path is replaced.
                File.Copy(selectedFilePath, OpenedLicensePath, True)

            Catch ex As Exception
                MessageBox.Show(ex.Message, LicReaderStrings.ErrLicenseCopyingFailed, MessageBoxButton.OK, MessageBoxImage.Error)
                ' After a failed copy the window stays open with no DialogResult, so the user can
                ' pick another file.
                Return
            End Try

            ' Setting DialogResult requires that the window was shown with ShowDialog.
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs)
        ' Returns False so the caller knows no new license was copied.
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub ErrorMessageWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Restores the stored size and position once the window is initialized.
        WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub

    Private Sub ErrorMessageWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Stores the current size and position as the window closes.
        WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub
End Class
