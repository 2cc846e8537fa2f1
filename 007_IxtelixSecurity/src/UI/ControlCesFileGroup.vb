Imports Ixtelix.Ces.Api

Namespace UI
''' <summary>
''' Wird anstelle der Anmeldung angezeigt, wenn die Ces-Datei fehlt oder keine Security-Profile hat.
''' Der Benutzer gibt den Ordner der Ces-Datei an; wird sie dort mit Security-Profilen gefunden, wird
''' ihr Pfad in der Registry gespeichert und das Ereignis Successfull ausgelöst.
''' </summary>
Friend Class ControlCesFileGroup

    Private Const CesFileName As String = "atusces.txt"

    Public Sub New()
        InitializeComponent()
        Me.lblTitle.Text = GlobalStrings.LoginControl_ProfileTitle
        Me.lblMessage.Text = GlobalStrings.LoginControl_ProfileIsNotFoundMsg
        Me.cmdTest.Text = GlobalStrings.LoginControl_TestMsg
    End Sub

    ''' <summary>
    ''' Ordner, in dem die Ces-Datei gesucht wird.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Folder() As String
        Get
            Return Me.txtFolder.Text
        End Get
        Set(value As String)
            Me.txtFolder.Text = value
        End Set
    End Property

    Private Sub cmdBrowse_Click(sender As Object, e As EventArgs) Handles cmdBrowse.Click
        Using dlg As New FolderBrowserDialog
            dlg.SelectedPath = Me.Folder
            If dlg.ShowDialog(Me) = DialogResult.OK Then Me.Folder = dlg.SelectedPath
        End Using
    End Sub

    Private Sub cmdTest_Click(sender As Object, e As EventArgs) Handles cmdTest.Click
        Me.CheckFolder()
    End Sub

    ''' <summary>
    ''' Sucht die Ces-Datei im angegebenen Ordner. Gibt True zurück, wenn sie Security-Profile enthält.
    ''' </summary>
    Public Function CheckFolder() As Boolean
        If String.IsNullOrWhiteSpace(Me.Folder) OrElse Not IO.Directory.Exists(Me.Folder) Then
            Me.lblMessage.Text = GlobalStrings.LoginControl_ProfileFolderIsIncorrectMsg
            Return False
        End If
        Dim cesPath As String = IO.Path.Combine(Me.Folder, CesFileName)
        If Not IO.File.Exists(cesPath) OrElse New CesFile(cesPath).ProfilesByProduct(Products.Security).Count = 0 Then
            Me.lblMessage.Text = GlobalStrings.LoginControl_ProfileIsNotFoundMsg
            Return False
        End If

        ' Dort speichern, wo CesFile.GetCesPathFromRegistry den Pfad liest
        Dim regKey As String = If(Environment.Is64BitProcess, "SOFTWARE\Wow6432Node\IXTELIX\CES", "SOFTWARE\IXTELIX\CES")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\" & regKey, "Cespfad", cesPath, Microsoft.Win32.RegistryValueKind.String)
        Me.lblMessage.Text = GlobalStrings.LoginControl_ProfileIsFoundMsg
        OnSuccessfull()
        Return True
    End Function

    ''' <summary>
    ''' Wird ausgelöst, wenn eine Ces-Datei mit Security-Profilen gefunden wurde.
    ''' </summary>
    Public Event Successfull As EventHandler

    Protected Sub OnSuccessfull()
        RaiseEvent Successfull(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
