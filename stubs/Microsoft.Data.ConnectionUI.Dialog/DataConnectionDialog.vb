' A stand-in for Microsoft.Data.ConnectionUI.Dialog (the "Data Connection" dialog of Visual
' Studio), which is not to be had here. It holds only what 010's UIHelper uses: the SQL Server
' and ODBC data sources with their providers, and a plain dialog in which the connection string
' is typed. Names follow the original, since callers store them.
Imports System.Windows.Forms

Namespace Microsoft.Data.ConnectionUI

    Public Class DataProvider
        Private Sub New(name As String, displayName As String)
            Me.Name = name
            Me.DisplayName = displayName
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property DisplayName As String

        Public Shared ReadOnly Property SqlDataProvider As New DataProvider("System.Data.SqlClient", ".NET Framework Data Provider for SQL Server")
        Public Shared ReadOnly Property OleDBDataProvider As New DataProvider("System.Data.OleDb", ".NET Framework Data Provider for OLE DB")
        Public Shared ReadOnly Property OdbcDataProvider As New DataProvider("System.Data.Odbc", ".NET Framework Data Provider for ODBC")

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    Public Class DataSource
        Private Sub New(name As String, displayName As String, ParamArray providers As DataProvider())
            Me.Name = name
            Me.DisplayName = displayName
            Me.Providers = providers
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property Providers As ICollection(Of DataProvider)
        Public ReadOnly Property DefaultProvider As DataProvider
            Get
                Return Providers.First()
            End Get
        End Property

        Public Shared ReadOnly Property SqlDataSource As New DataSource("MicrosoftSqlServer", "Microsoft SQL Server", DataProvider.SqlDataProvider, DataProvider.OleDBDataProvider)
        Public Shared ReadOnly Property OdbcDataSource As New DataSource("OdbcDsn", "Microsoft ODBC Data Source", DataProvider.OdbcDataProvider)

        Public Shared Sub AddStandardDataSources(dialog As DataConnectionDialog)
            dialog.DataSources.Add(SqlDataSource)
            dialog.DataSources.Add(OdbcDataSource)
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    ''' <summary>
    ''' Shows the chosen data source and provider and lets the user type the connection string.
    ''' </summary>
    Public Class DataConnectionDialog
        Inherits Form

        Private ReadOnly lblSource As New Label With {.Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(4)}
        Private ReadOnly txtConnectionString As New TextBox With {.Dock = DockStyle.Top}

        Public Sub New()
            Text = "Verbindung hinzufügen"
            Width = 600
            Height = 150
            StartPosition = FormStartPosition.CenterParent
            Dim btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim btnCancel As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel}
            Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
            pnlButtons.Controls.AddRange({btnCancel, btnOk})
            Controls.AddRange({txtConnectionString, lblSource, pnlButtons})
            AcceptButton = btnOk
            CancelButton = btnCancel
        End Sub

        Public ReadOnly Property DataSources As ICollection(Of DataSource) = New List(Of DataSource)
        Public Property SelectedDataSource As DataSource
        Public Property SelectedDataProvider As DataProvider

        Public Property ConnectionString As String
            Get
                Return txtConnectionString.Text
            End Get
            Set(value As String)
                txtConnectionString.Text = value
            End Set
        End Property

        Public Overloads Shared Function Show(dialog As DataConnectionDialog) As DialogResult
            Return dialog.ShowDialog()
        End Function

        Protected Overrides Sub OnShown(e As EventArgs)
            lblSource.Text = String.Format("Datenquelle: {0}    Anbieter: {1}", SelectedDataSource, SelectedDataProvider)
            MyBase.OnShown(e)
        End Sub
    End Class

End Namespace
