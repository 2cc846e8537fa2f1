' Lets the user pick a zip file and hands it to ReportServerManager.ImportData, returning whether
' the import succeeded. Each public import method takes the same steps: it opens a file dialog at
' the last used folder, stores the chosen folder in the persisted settings, shows the busy state
' and calls the manager. ImportAll and both Import overloads pass the manager's ReportPath and no
' table list. ImportVariables passes table infos built from the manager's ParameterTypes and no
' path. Exceptions are shown in a message box, and the method then returns False.
Imports System.ComponentModel
Imports Ixtelix.Data.Extensions
Imports Ixtelix.Data
Imports System.IO
Imports System.Windows
Imports Microsoft.Win32
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Tools
Imports Ixtelix.ReportServer.Utility


Public Class ImportData

  Public Sub New(repServerManager As ReportServerManager)
    ' Each instance is bound to one ReportServerManager for its whole lifetime, so Nothing is
    ' refused here.
    If repServerManager Is Nothing Then Throw New ArgumentNullException(NameOf(repServerManager))


    Me._RootServerManager = repServerManager
  End Sub

  Public ReadOnly Property RootServerManager As ReportServerManager
  ''' <summary>
  ''' Backed by ControlSettings rather than a field, and each assignment saves the settings at once,
  ''' so the folder outlives the instance and is shared by all instances.
  ''' </summary>
  Public Property LastPathOfImport As String
    Get
      Return ControlSettings.Default.LastImportPath
    End Get
    Set(value As String)
      ControlSettings.Default.LastImportPath = value
      ControlSettings.Default.Save()
    End Set
  End Property


  Public Function ImportAll() As Boolean
    Dim retbool As Boolean

    Try
      Dim ofdImportFile As New OpenFileDialog With {.Title = RptSrvUIStrings.TitleSelectFileForImport, .Filter = "Zip File|*.zip"}

      ' Falls back to the user's Documents folder when no folder has been stored yet or the stored
      ' folder no longer exists.
      If String.IsNullOrWhiteSpace(LastPathOfImport) OrElse Not Directory.Exists(LastPathOfImport) Then
        ofdImportFile.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
      Else
        ofdImportFile.InitialDirectory = LastPathOfImport
      End If

      ' ShowDialog returns a nullable Boolean, so a cancelled dialog counts as False and skips the
      ' import.
      If ofdImportFile.ShowDialog Then
        UIServices.SetBusyState()
        ' The folder is stored before the import runs, so it is kept even if ImportData then
        ' throws.
        Me.LastPathOfImport = Path.GetDirectoryName(ofdImportFile.FileName)
        retbool = Me.RootServerManager.ImportData(ofdImportFile.FileName, Nothing, Me.RootServerManager.ReportPath, False)

      Else
        retbool = False
      End If

    Catch ex As Exception
      ' retbool keeps its default of False on this path, so a failed import returns False after
      ' the message is shown.
      MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
    End Try

    Return retbool

  End Function

  Public Function Import(reportTree As ReportTree) As Boolean
    If reportTree Is Nothing Then Throw New ArgumentNullException(NameOf(reportTree))

    Dim retbool As Boolean

    Try
      Dim ofdImportFile As New OpenFileDialog With {.Title = RptSrvUIStrings.TitleSelectFileForImport, .Filter = "Zip File|*.zip"}

      If String.IsNullOrWhiteSpace(LastPathOfImport) OrElse Not Directory.Exists(LastPathOfImport) Then
        ofdImportFile.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
      Else
        ofdImportFile.InitialDirectory = LastPathOfImport
      End If

      If ofdImportFile.ShowDialog Then
        UIServices.SetBusyState()
        Me.LastPathOfImport = Path.GetDirectoryName(ofdImportFile.FileName)
        retbool = Me.RootServerManager.ImportData(ofdImportFile.FileName, Nothing, Me.RootServerManager.ReportPath, False)

      Else
        retbool = False
      End If

    Catch ex As Exception
      MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
    End Try

    Return retbool

  End Function

  Public Function Import(report As Report) As Boolean
    If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))

    Dim retbool As Boolean

    Try
      Dim ofdImportFile As New OpenFileDialog With {.Title = RptSrvUIStrings.TitleSelectFileForImport, .Filter = "Zip File|*.zip"}

      If String.IsNullOrWhiteSpace(LastPathOfImport) OrElse Not Directory.Exists(LastPathOfImport) Then
        ofdImportFile.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
      Else
        ofdImportFile.InitialDirectory = LastPathOfImport
      End If

      If ofdImportFile.ShowDialog Then
        UIServices.SetBusyState()
        Me.LastPathOfImport = Path.GetDirectoryName(ofdImportFile.FileName)
        retbool = Me.RootServerManager.ImportData(ofdImportFile.FileName, Nothing, Me.RootServerManager.ReportPath, False)

      Else
        retbool = False
      End If

    Catch ex As Exception
      MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
    End Try

    Return retbool

  End Function

  Public Function ImportVariables() As Boolean
    Dim retbool As Boolean

    Try
      Dim ofdImportFile As New OpenFileDialog With {.Title = RptSrvUIStrings.TitleSelectFileForImport, .Filter = "Zip File|*.zip"}

      If String.IsNullOrWhiteSpace(LastPathOfImport) OrElse Not Directory.Exists(LastPathOfImport) Then
        ofdImportFile.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
      Else
        ofdImportFile.InitialDirectory = LastPathOfImport
      End If

      If ofdImportFile.ShowDialog Then
        UIServices.SetBusyState()
        Me.LastPathOfImport = Path.GetDirectoryName(ofdImportFile.FileName)
        ' The table infos are built on each call from the manager's current ParameterTypes.
        retbool = Me.RootServerManager.ImportData(ofdImportFile.FileName, ExportExtensions.GetExportTableInfos(Me.RootServerManager.ParameterTypes), Nothing, False)
      Else
        retbool = False
      End If

    Catch ex As Exception
      MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
    End Try

    Return retbool

  End Function


End Class
