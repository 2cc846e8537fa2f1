Imports System.Windows.Forms
Imports Ixtelix.InterfaceTo
Imports TopalClient
Imports Xunit

''' <summary>
''' The logon box on a form (under Xvfb) against the Topal API stand-in, whose server knows one user
''' and two clients.
''' </summary>
Public Class TopalLogOnBoxTests
    <Fact>
    Public Sub LogsOnAndListsClientsAndFiscalYears()
        ' The server state is static and shared, so users and clients are set up, and the client
        ' list cleared, before every run.
        TopalServerAPI.Manager.ServerUsers("TopUser") = "topal"
        TopalServerAPI.Manager.ServerClients.Clear()
        ' Client 1 has fiscal years 11 and 12, and client 2 has only year 21.
        TopalServerAPI.Manager.ServerClients.Add(New Client(1, "Demo AG", New FiscalYear(11, #1/1/2023#, #12/31/2023#), New FiscalYear(12, #1/1/2024#, #12/31/2024#)))
        TopalServerAPI.Manager.ServerClients.Add(New Client(2, "Muster GmbH", New FiscalYear(21, #7/1/2024#, #6/30/2025#)))
        Using form As New Form
            Dim box As New TopalLogOnBox
            form.Controls.Add(box)
            form.Show()
            Dim connect = CType(box.Controls.Find("cmdConnect", True)(0), Button)
            Dim clients = CType(box.Controls.Find("cboClients", True)(0), ComboBox)
            Dim years = CType(box.Controls.Find("cboFiscalYears", True)(0), ComboBox)
            ' Before a connection, client selection is disabled.
            Assert.False(clients.Enabled)
            box.Password = "topal"
            ' Only the password is set before the connect button is clicked.
            connect.PerformClick()

            ' After a connection the button turns into a Disconnect button.
            Assert.Equal("Disconnect", connect.Text)
            Assert.Equal({"Demo AG", "Muster GmbH"}, clients.Items.Cast(Of Object).Select(Function(c) c.ToString))
            Assert.Equal(2, years.Items.Count)
            ' After connecting, the first client is selected together with its 2024 year, id 12.
            Assert.Equal(1, box.Clientid)
            Assert.Equal(12, box.BusinessYear)
            ' FullYear joins start and end date in the current culture's short date format with "
            ' - ".
            Assert.Equal(#1/1/2024#.ToString("d") & " - " & #12/31/2024#.ToString("d"), box.FullYear)

            ' Choosing another client reloads the year list, and client 2 has only year 21.
            clients.SelectedIndex = 1
            Assert.Equal("Muster GmbH", box.ClientName)
            Assert.Equal(21, box.BusinessYear)
            Assert.Equal(1, years.Items.Count)

            ' A host's log-off leaves the box disconnected, and the button logs on again.
            box.LogOff()
            Assert.Equal("Connect", connect.Text)
            Assert.False(clients.Enabled)
            ' While disconnected, FullYear throws instead of returning an empty value.
            Assert.Throws(Of InvalidOperationException)(Function() box.FullYear)
            connect.PerformClick()
            Assert.Equal("Disconnect", connect.Text)

            ' A second click on the button disconnects, and client selection is cleared.
            connect.PerformClick()
            Assert.Equal("Connect", connect.Text)
            Assert.False(clients.Enabled)
            Assert.Null(box.ClientName)
            ' Logging off a box that is already disconnected is expected not to throw.
            box.LogOff()
        End Using
    End Sub
End Class
