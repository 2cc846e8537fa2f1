' A stand-in for Microsoft.Data.ConnectionUI.Dialog (the "Data Connection" dialog of Visual
' Studio), which is not to be had here. It holds only what 010's UIHelper uses: the SQL Server
' and ODBC data sources with their providers, and a plain dialog in which the data source and
' its provider are chosen and the connection string is typed. Names follow the original, since
' callers store them.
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
    ''' Lets the user choose the data source and its provider and type the connection string.
    ''' </summary>
    Public Class DataConnectionDialog
        Inherits Form

        Private ReadOnly cboSource As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly cboProvider As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly txtConnectionString As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Enabled = False}

        Public Sub New()
            Text = "Verbindung hinzufügen"
            Width = 600
            Height = 170
            StartPosition = FormStartPosition.CenterParent
            Dim btnCancel As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel}
            Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
            pnlButtons.Controls.AddRange({btnCancel, btnOk})
            Controls.AddRange({txtConnectionString, cboProvider, cboSource, pnlButtons})
            AddHandler cboSource.SelectedIndexChanged, AddressOf CboSource_SelectedIndexChanged
            AddHandler cboProvider.SelectedIndexChanged, Sub() SelectedDataProvider = CType(cboProvider.SelectedItem, DataProvider)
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
            cboSource.Items.AddRange(DataSources.ToArray())
            If SelectedDataSource IsNot Nothing Then cboSource.SelectedItem = SelectedDataSource
            MyBase.OnShown(e)
        End Sub

        ''' <summary>
        ''' Enables OK, offers the chosen source's providers and keeps the selected provider where the source has
        ''' it, else takes the source's default provider.
        ''' </summary>
        Private Sub CboSource_SelectedIndexChanged(sender As Object, e As EventArgs)
            Dim provider = SelectedDataProvider
            SelectedDataSource = CType(cboSource.SelectedItem, DataSource)
            btnOk.Enabled = True
            cboProvider.Items.Clear()
            cboProvider.Items.AddRange(SelectedDataSource.Providers.ToArray())
            cboProvider.SelectedItem = If(SelectedDataSource.Providers.Contains(provider), provider, SelectedDataSource.DefaultProvider)
        End Sub
    End Class

End Namespace
