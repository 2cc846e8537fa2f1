''' <summary>
''' Zeigt die Datensätze, deren Speichern an einer Parallelitätsverletzung gescheitert ist.
''' Die Adapter füllen <see cref="dgvErrorRows"/>; geänderte Zellen sind rot.
''' </summary>
Public Class DBConcurrencyExceptionDialog
    Inherits Form

    ''' <summary>
    ''' Public so the adapters can fill the grid; users cannot edit it.
    ''' </summary>
    Public dgvErrorRows As DataGridView
    Private lblInfo As Label
    Private btnOK As Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        dgvErrorRows = New DataGridView()
        lblInfo = New Label()
        btnOK = New Button()

        lblInfo.Dock = DockStyle.Top
        lblInfo.Height = 40
        lblInfo.Text = "Die folgenden Datensätze wurden in der Zwischenzeit von einem anderen Benutzer geändert oder gelöscht. Die Änderungen konnten nicht gespeichert werden."

        dgvErrorRows.Dock = DockStyle.Fill
        dgvErrorRows.AllowUserToAddRows = False
        dgvErrorRows.AllowUserToDeleteRows = False
        dgvErrorRows.ReadOnly = True

        btnOK.Text = "OK"
        btnOK.Dock = DockStyle.Bottom
        btnOK.DialogResult = DialogResult.OK

        Controls.Add(dgvErrorRows)
        Controls.Add(lblInfo)
        Controls.Add(btnOK)
        AcceptButton = btnOK
        CancelButton = btnOK
        ClientSize = New Size(640, 320)
        StartPosition = FormStartPosition.CenterScreen
        Text = "Datenbank: Parallelitätsverletzung"
    End Sub

End Class
