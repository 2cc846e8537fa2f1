Imports System.Data.Odbc
Imports Ixtelix.Data.Core
Imports Ixtelix.LicReader
Imports Ixtelix.LicenseCheckManager
Imports Xunit

''' <summary>
''' Drops the licence tables in the MariaDB database named by IXTELIX_TEST_ODBC (see .ci/db), then
''' connects the manager, which migrates them anew. The schema-version table is one per database,
''' so it is dropped before and after, for the next part's migration.
''' </summary>
Public Class LicDbFixture
    Implements IDisposable
    Public ReadOnly ConnString As String = Environment.GetEnvironmentVariable("IXTELIX_TEST_ODBC")
    Public ReadOnly Connected As Boolean

    Public Sub New()
        For Each table In {"def_ver", "tblLCProof", "DBShemaVersion"}
            Scalar("DROP TABLE IF EXISTS [" & table & "]")
        Next
        Connected = New LicCheckManager().SetConnection(ProviderName.Odbc, ConnString)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Scalar("DROP TABLE IF EXISTS [DBShemaVersion]")
    End Sub

    Public Function Scalar(sql As String, ParamArray values As Object()) As Object
        Using conn As New OdbcConnection(ConnString), cmd As New OdbcCommand(sql, conn)
            For Each value In values
                cmd.Parameters.AddWithValue("p", value)
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Class

Public Class LicCheckManagerTests
    Implements IClassFixture(Of LicDbFixture)

    Private ReadOnly db As LicDbFixture

    Public Sub New(fixture As LicDbFixture)
        db = fixture
    End Sub

    <Fact>
    Public Sub SetConnectionMigratesTheLicenceTables()
        Assert.True(db.Connected)
        Assert.Equal(0, CInt(db.Scalar("SELECT COUNT(*) FROM [def_ver] WHERE [dver_num] = 'none'")))
        Assert.Equal(0, CInt(db.Scalar("SELECT COUNT(*) FROM [tblLCProof] WHERE [CheckingText] = 'none'")))
    End Sub

    <Fact>
    Public Sub InitManagerNeverGrantsALicenceReadLicenseRefused()
        Dim reader As New LicReaderManager()
        Assert.Equal(ExecutionMode.ErrorMode, reader.ReadLicense("missing.lic", "ABC", 1.0F, True))
        Dim granted As Boolean
        Try
            granted = New LicCheckManager().InitManager(New List(Of LicensedModule), reader)
        Catch ex As NullReferenceException
        End Try
        Assert.False(granted)
    End Sub

    <Fact>
    Public Sub CreateLCProofEntryWritesTheUsageRow()
        Dim mgr As New LicCheckManager()
        mgr.CreateLCProofEntry(EntryType.Warning, True, "prof", "db", "srv", "app", 12, "t004 proof")
        Assert.Equal(mgr.DeviceName, db.Scalar("SELECT [DeviceName] FROM [tblLCProof] WHERE [CheckingText] = ?", "t004 proof"))
        Assert.Equal(3, CInt(db.Scalar("SELECT [EntryType] FROM [tblLCProof] WHERE [CheckingText] = ? AND [LicensedModuleNbr] = 12 AND [WindowsLogin] = ?", "t004 proof", Environment.UserName)))
    End Sub

    ''' <summary>
    ''' Rows saved for other devices are found by the lookups, after a reload from the database.
    ''' </summary>
    <Fact>
    Public Sub LookupsFindSavedRows()
        Dim refNumber = Guid.NewGuid
        Dim mgr As New LicCheckManager()
        mgr.ActivatedModules.Add(New ActivatedModule With {.Key = "T004PC1|user1", .Value = "D1|S1", .Code = "7|True|1"})
        mgr.ActivatedModules.Add(New ActivatedModule With {.Key = "T004PC2|user2", .Value = "D2|S2", .Code = "8|False|1"})
        mgr.ActivatedModules.Save(False)
        mgr.RegisteredLicenses.Add(New RegisteredLicense(refNumber.ToString, Guid.NewGuid.ToString, False))
        mgr.RegisteredLicenses.Save(False)

        Dim reloaded As New LicCheckManager()
        Assert.Equal(7, reloaded.ActivatedModules.ItemByKey("t004pc1|USER1").CodeOnly)
        Assert.Equal("T004PC2", reloaded.ActivatedModules.ItemByUserName("user2").DeviceNameOnly)
        Assert.True(reloaded.IsLicenseRegistered(refNumber))
        Assert.False(reloaded.IsLicenseRegistered(Guid.NewGuid))
    End Sub

    ''' <summary>
    ''' With no activated module for this device and user, the periodic check of the usage log
    ''' fails (on its timer thread that ends the program).
    ''' </summary>
    <Fact>
    Public Sub TimerCallbackFailsWithoutAnActivatedModuleForThisDevice()
        Dim mgr As New LicCheckManager()
        mgr.ActivatedModules.Add(New ActivatedModule With {.Key = "T004PC3|" & mgr.UserName, .Value = "D3|S3", .Code = "7|True|1"})
        mgr.ActivatedModules.Save(False)
        Assert.Null(mgr.ActivatedModule)
        Assert.Throws(Of InvalidOperationException)(Sub() mgr.TimerCallback(Nothing))
    End Sub

End Class
