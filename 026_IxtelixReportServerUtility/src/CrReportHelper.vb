Imports System.IO
Imports System.Security
Imports System.Windows
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports Ixtelix.Data.Core
Imports Ixtelix.Data

''' <summary>Report laden und db-Verbindung anpassen. Achtung kein Befehl zum Speichern da sehr langsam!</summary>
Public NotInheritable Class CrReportHelper
    ''' <summary>
    ''' All state is Shared, so only one report is open at a time; each entry point closes the
    ''' previous report first.
    ''' </summary>
    Private Const CrDsnName As String = "CrConnection"
    Private Const CrDsnDesc As String = "DSN für IXTELIX Report Server"
    Private Shared _provider As ProviderName
    Private Shared _connectionString As String
    Private Shared _report As ReportDocument
    Private Shared _reportPath As String
    Private Shared origEnableSaveDataWithReport As Boolean

    Private Sub New()
    End Sub

    ''' <summary>
    ''' MessageBox.Show with the WPF enums passed as numbers. Mono has no WPF and cannot compile a
    ''' method whose body names a WPF type; kept here, a report opens there unless an error is shown.
    ''' </summary>
    Private Shared Sub ShowMessage(text As String, caption As String, button As Integer, icon As Integer)
        MessageBox.Show(text, caption, CType(button, MessageBoxButton), CType(icon, MessageBoxImage))
    End Sub

    ''' <summary>Report laden und Verbindung anpassen</summary>
    Public Shared Function OpenReport(ByVal reportPath As String, ByVal provider As ProviderName,
                                      ByVal connectionString As String) As ReportDocument
        'zuerst Report schließen, falls noch immer offen
        Close()
        ' Errors are shown in a message box, not rethrown; the result is Nothing when the
        ' connection setup returns False.
        Try
            'report existiert?
            If File.Exists(reportPath) = False Then
                Throw New FileNotFoundException(String.Format(RepUtilityStrings.ExRepFileNotFound, reportPath), reportPath)
            End If
            'update conn
            If UpdateConnection(reportPath, provider, connectionString, False) = False Then
                Return Nothing
            End If
            'aktuell geöffneten Report zwischenspeichern und nachher wiederherstellen
            If origEnableSaveDataWithReport Then
                SaveReport()
            End If
        Catch ex As Exception
            ShowMessage(ex.Message, "Error - OpenReport", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
        Return _report    ' nicht nothing wenn nicht gewünscht da Verbindung nicht sauber hergestellt werden konnt
    End Function

    ''' <summary>Report laden und Verbindung anpassen und schließen</summary>
    Public Shared Function UpdateConnection(ByVal reportPath As String, ByVal provider As ProviderName,
                                            ByVal connectionString As String) As Boolean
        ' This overload always saves and closes, so no report stays open afterwards.
        Dim res = UpdateConnection(reportPath, provider, connectionString, True)     'Report immer schließen da nicht mehr benötigt
        Close()
        Return res
    End Function

    Private Shared Function UpdateConnection(ByVal reportPath As String, ByVal provider As ProviderName,
                                             ByVal connectionString As String, ByVal saveRep As Boolean) As Boolean
        'zuerst Report schließen, falls noch immer offen
        Close()
        Try
            'report existiert?
            If File.Exists(reportPath) = False Then
                Throw New FileNotFoundException(String.Format(RepUtilityStrings.ExRepFileNotFound, reportPath), reportPath)
            End If
            'Report öffnen
            _reportPath = reportPath
            _provider = provider
            _connectionString = connectionString

            'Update ODBC Connection (nur falls benötigt)
            If CheckOdbcDsn() = False Then
                Return False
            End If

            ' LoadReport shows load errors itself and still returns a document, so a failed load
            ' surfaces in ConfigureReport.
            _report = LoadReport(_reportPath)
            origEnableSaveDataWithReport = _report.ReportOptions.EnableSaveDataWithReport  'original merken weil es durch das Laden vom ODBC und setzen der Verbindung geändert wird
            If ConfigureReport(_report) = False Then
                Return False
            End If
            'Report speichern
            If saveRep Then
                SaveReport()
            End If
            Return True
        Catch ex As Exception
            ShowMessage(ex.Message, "Error - UpdateConnection", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End Try
    End Function

    ''' <summary>Den aktuellen Report speichern (Report muss geöffnet sein)</summary>
    Public Shared Sub SaveReport()
        If _report Is Nothing Then Return
        'in temppfad speichern
        Dim tmpPath As String = CreateTempPath(_reportPath)
        If File.Exists(tmpPath) Then File.Delete(tmpPath)  'falls bereits besteht löschen sonst wird Fehler geworfen da keine zwei gleichen Dateien gleichzeitig existieren dürfen
        _report.SaveAs(tmpPath, False)
        ' The report is closed before the original file is deleted; between the delete and the
        ' move only the Temp_ copy exists on disk.
        Close()
        'Originaldatei löschen, tmpfile umbennen und wieder laden
        File.Delete(_reportPath)
        RenameFile(tmpPath, _reportPath)
        ' The report is reloaded and reconnected so it stays usable after saving;
        ' if ConfigureReport fails, the report is closed.
        _report = LoadReport(_reportPath)
        If ConfigureReport(_report) = False Then
            Close()
        End If
    End Sub

    Private Shared Function CreateTempPath(ByVal reportPath As String) As String
        'DirectorySeparatorchar muss sich nicht kümmern wann "\" unter linux "/" benötigt wird
        Dim path As String = IO.Path.GetDirectoryName(reportPath)
        Dim name As String = IO.Path.GetFileName(reportPath)
        ' Example: "C:\rep\a.rpt" gives "C:\rep\Temp_a.rpt" in the same folder.
        Dim tmpName As String = "Temp_" & name        'mit temp_ prefix versehen
        Return IO.Path.Combine(path, tmpName)
    End Function

    Private Shared Sub RenameFile(ByVal srcPath As String, ByVal destPath As String)
        Dim tmpP As New FileInfo(srcPath)
        ' FileInfo.MoveTo throws if the destination exists, which is why SaveReport deletes the
        ' original first.
        tmpP.MoveTo(destPath)
    End Sub

    ''' <summary>Schließen des Report sobald nicht mehr benötigt</summary>
    Public Shared Sub Close()
        ' Calling Close with no open report does nothing.
        If _report Is Nothing Then Return
        _report.Close()
        _report.Dispose()
        _report = Nothing
    End Sub

    ''' <summary>Ev. ODBC_DSN anlegen</summary>
    ''' <remarks>ODBC Connection anlegen da Crystal kein Connection-String von OleDb kann, nur von ODBC</remarks>
    Private Shared Function CheckOdbcDsn() As Boolean
        Dim connHelp As New DbConnectionStringHelper(_provider)
        connHelp.ConnectionString = _connectionString
        'nur anlegen falls noch nicht vorhanden, sonst gibt es Fehler wenn verschiedene Usernames drinstehen
        'username und PW wird direkt bei der Connection mitgesendet, ist zumindest unter CR10SP4 getestet 
        'und funktioniert wenn anderer username hinterlegt ist - noch nicht in CR oder Programm hinterlegt waren.
        If String.IsNullOrWhiteSpace(connHelp.DSN) Then
            ' A missing DSN is always created for the "SQL Server" ODBC driver under the fixed
            ' name CrDsnName, whatever _provider is.
            If OdbcDataSources.CreateMsSqlOdbcDsn(CrDsnName, "SQL Server", connHelp.DbServer,
                                       connHelp.Database, "", connHelp.IsTrusted, CrDsnDesc) = False Then
                Return False
            End If
        End If
        Return True
    End Function

    Private Shared Function LoadReport(ByVal reportPath As String) As ReportDocument
        Dim rep As New ReportDocument
        Try
            rep.Load(reportPath)
        Catch ex As Exception
            ShowMessage(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
        Return rep
    End Function

    Private Shared Function ConfigureReport(ByVal report As ReportDocument) As Boolean
        Try
            Dim connHelp As New DbConnectionStringHelper(_provider)
            connHelp.ConnectionString = _connectionString

            Dim crConn As New CrystalDecisions.Shared.ConnectionInfo()

            'wenn der Connectionstring keine DSN enthält, muss der Name vom angelegten ODBC DSN übergeben werden, sonst die DSN selbst
            If String.IsNullOrWhiteSpace(connHelp.DSN) Then
                crConn.ServerName = CrDsnName
                crConn.DatabaseName = connHelp.Database
            Else
                crConn.ServerName = connHelp.DSN
                ' With a named DSN, the database name is read from that DSN's "Database"
                ' attribute, not from the connection string.
                crConn.DatabaseName = OdbcDataSources.ReadAttribute(connHelp.DSN, "Database")
            End If
            crConn.IntegratedSecurity = connHelp.IsTrusted
            crConn.UserID = connHelp.UserName
            crConn.Password = connHelp.Password
            crConn.Type = ConnectionInfoType.CRQE

            CrReportHelper.SetDBLogonForReport(crConn, report)

            'Subreports ebenfalls updaten
            For Each subReport As ReportDocument In report.Subreports
                ' The main report and every subreport get the same ConnectionInfo object.
                CrReportHelper.SetDBLogonForReport(crConn, subReport)
            Next

            'Speichern auf false setzen, überschreiben von Originaldatei verhindern (falls mal vorkommt)
            report.ReportOptions.EnableSaveDataWithReport = False
            Return True

        Catch ex As Exception
            ShowMessage(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End Try
    End Function

    ''' <summary>Verbindung auf allen Tabellen ändern</summary>
    Private Shared Sub SetDBLogonForReport(ByVal myConnectionInfo As ConnectionInfo, ByVal myReportDocument As ReportDocument)
        Dim myTables As CrystalDecisions.CrystalReports.Engine.Tables = myReportDocument.Database.Tables
        For Each myTable As CrystalDecisions.CrystalReports.Engine.Table In myTables
            Dim myTableLogonInfo As CrystalDecisions.Shared.TableLogOnInfo = myTable.LogOnInfo
            ' The changed logon info takes effect on the table only through ApplyLogOnInfo.
            myTableLogonInfo.ConnectionInfo = myConnectionInfo
            myTable.ApplyLogOnInfo(myTableLogonInfo)
        Next
    End Sub

End Class
