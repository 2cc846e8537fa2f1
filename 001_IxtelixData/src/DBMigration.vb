Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports Entity.DBShema
Imports Ixtelix.Data.Core

''' <summary>
''' Angaben für die Prüfung und Migration des Datenbank-Schemas (CheckAndMigrateDB).
''' </summary>
Public Class DBMigrationOptions

    ''' <summary>
    ''' Pfad der Dbdf-Datei mit den Schema-Versionen.
    ''' </summary>
    Public Property DBShemaFilePath As String

    ''' <summary>
    ''' Inhalt der Dbdf-Datei (z.B. aus den Ressourcen); hat Vorrang vor DBShemaFilePath.
    ''' </summary>
    Public Property DBShemaFileData As Byte()

    ''' <summary>
    ''' Verzeichnis für das Migrations-Protokoll; leer = kein Protokoll.
    ''' </summary>
    Public Property LogDirPath As String

    ''' <summary>
    ''' Relationen, die sich nicht anlegen lassen (z.B. weil vorhandene Daten sie verletzen),
    ''' werden protokolliert und übergangen.
    ''' </summary>
    Public Property RelNoCheck As Boolean

    ''' <summary>
    ''' Relationen der Dbdf-Datei werden nicht angelegt.
    ''' </summary>
    Public Property NoRelations As Boolean

    ''' <summary>
    ''' Ohne Rückfragen migrieren (die Migration fragt nichts).
    ''' </summary>
    Public Property Silent As Boolean

    ''' <summary>
    ''' Die Schema-Version der Datenbank nach CheckAndMigrateDB; negativ = noch nicht ermittelt.
    ''' </summary>
    Public Property ShemaVersionNr As Integer = -1

End Class

''' <summary>
''' Bringt das Schema einer Datenbank auf den Stand der Dbdf-Datei.
''' </summary>
Public Module DBMigration

    ''' <summary>
    ''' Tabelle, in der die Datenbank die Schema-Versionen jeder Dbdf-Datei (nach deren Name) führt.
    ''' </summary>
    Private Const VersionTable As String = "DBShemaVersion"

    ''' <summary>
    ''' Liest die Schema-Version der Datenbank und führt die Versionen der Dbdf-Datei aus, die
    ''' neuer sind. Eine Datenbank ohne Versions-Tabelle wird ab der letzten vollständigen
    ''' Version (LastVersionWithAllTables) angelegt. Ohne Dbdf-Angaben gibt es nichts zu tun.
    ''' </summary>
    ''' <param name="provider">Name des Providers (ProviderName.ToString).</param>
    ''' <returns>True, wenn die Datenbank auf dem Stand der Dbdf-Datei ist.</returns>
    Public Function CheckAndMigrateDB(ByVal provider As String, ByVal connStr As String, ByVal options As DBMigrationOptions) As Boolean
        If options Is Nothing Then Return True

        Dim dbdf As DBDefinitionFile
        If options.DBShemaFileData IsNot Nothing AndAlso options.DBShemaFileData.Length > 0 Then
            dbdf = New DBDefinitionFile(options.DBShemaFileData)
        ElseIf Not String.IsNullOrWhiteSpace(options.DBShemaFilePath) AndAlso File.Exists(options.DBShemaFilePath) Then
            dbdf = New DBDefinitionFile(options.DBShemaFilePath)
        Else
            Return True
        End If

        Dim prov = DirectCast([Enum].Parse(GetType(ProviderName), provider, True), ProviderName)
        Using conn As DbConnection = prov.CreateDbConnection(connStr)
            conn.Open()
            Dim current As Integer = ReadVersion(prov, conn, dbdf.Name)
            Dim pending As New List(Of DBVersion)
            If current < 0 Then
                ' New tables: the last full version creates every table, later versions follow.
                Dim baseVersion As DBVersion = dbdf.LastVersionWithAllTables
                If baseVersion Is Nothing Then Throw New InvalidOperationException("Die Dbdf-Datei enthält keine vollständige Version.")
                If current = -2 Then Execute(prov, conn, Nothing, "CREATE TABLE [" & VersionTable & "] ([Definition] NVARCHAR(100) NOT NULL, [VersionNr] INT NOT NULL, PRIMARY KEY ([Definition], [VersionNr]))", options, False)
                pending.Add(baseVersion)
                current = baseVersion.Nr
            End If
            pending.AddRange(dbdf.Versions.Where(Function(itm) itm.Nr > current).OrderBy(Function(itm) itm.Nr))

            For Each version In pending
                Log(options, String.Format(CultureInfo.InvariantCulture, "Version {0}", version.Nr))
                Using tx As DbTransaction = conn.BeginTransaction()
                    For Each stmt In version.Statements
                        Execute(prov, conn, tx, stmt, options, False)
                    Next
                    If Not options.NoRelations Then
                        For Each stmt In version.RelationStatements
                            Execute(prov, conn, tx, stmt, options, options.RelNoCheck)
                        Next
                    End If
                    Using cmd As DbCommand = prov.CreateDbCommand(conn)
                        cmd.Transaction = tx
                        cmd.CommandText = "INSERT INTO [" & VersionTable & "] ([Definition], [VersionNr]) VALUES (" & ParameterMarks(prov, 2) & ")"
                        AddParameter(prov, cmd, dbdf.Name)
                        AddParameter(prov, cmd, version.Nr)
                        cmd.ExecuteNonQuery()
                    End Using
                    tx.Commit()
                End Using
            Next

            options.ShemaVersionNr = If(pending.Count > 0, pending.Last().Nr, current)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Die höchste eingetragene Version der Dbdf-Datei; -1 ohne Eintrag, -2, wenn es die
    ''' Versions-Tabelle nicht gibt.
    ''' </summary>
    Private Function ReadVersion(ByVal prov As ProviderName, ByVal conn As DbConnection, ByVal definition As String) As Integer
        Using cmd As DbCommand = prov.CreateDbCommand(conn)
            cmd.CommandText = "SELECT MAX([VersionNr]) FROM [" & VersionTable & "] WHERE [Definition] = " & ParameterMarks(prov, 1)
            AddParameter(prov, cmd, definition)
            Try
                Dim res = cmd.ExecuteScalar()
                Return If(res Is Nothing OrElse IsDBNull(res), -1, CInt(res))
            Catch ex As DbException
                ' The table is read on every server type alike; a missing table throws.
                Return -2
            End Try
        End Using
    End Function

    Private Function ParameterMarks(ByVal prov As ProviderName, ByVal count As Integer) As String
        Return String.Join(", ", Enumerable.Range(1, count).Select(Function(i) If(prov = ProviderName.Odbc OrElse prov = ProviderName.OleDb, "?", "@p" & i)))
    End Function

    Private Sub AddParameter(ByVal prov As ProviderName, ByVal cmd As DbCommand, ByVal value As Object)
        Dim par As DbParameter = prov.CreateDbParameter()
        par.ParameterName = "@p" & (cmd.Parameters.Count + 1)
        par.Value = value
        cmd.Parameters.Add(par)
    End Sub

    Private Sub Execute(ByVal prov As ProviderName, ByVal conn As DbConnection, ByVal tx As DbTransaction, ByVal sql As String, ByVal options As DBMigrationOptions, ByVal skipOnError As Boolean)
        Using cmd As DbCommand = prov.CreateDbCommand(conn)
            cmd.Transaction = tx
            cmd.CommandText = sql
            Try
                cmd.ExecuteNonQuery()
                Log(options, sql)
            Catch ex As DbException When skipOnError
                Log(options, "Übergangen: " & sql & " - " & ex.Message)
            End Try
        End Using
    End Sub

    Private Sub Log(ByVal options As DBMigrationOptions, ByVal text As String)
        If String.IsNullOrWhiteSpace(options.LogDirPath) Then Return
        Directory.CreateDirectory(options.LogDirPath)
        File.AppendAllText(Path.Combine(options.LogDirPath, "DBMigration.log"), Date.Now.ToString("s", CultureInfo.InvariantCulture) & " " & text & Environment.NewLine)
    End Sub

End Module

Namespace Global.Entity.DBShema

    ''' <summary>
    ''' Eine Dbdf-Datei: XML mit den Schema-Versionen einer Anwendung.
    ''' &lt;DBDefinition Name="..."&gt;&lt;Version Nr="1" AllTables="true"&gt;&lt;Sql&gt;CREATE TABLE ...&lt;/Sql&gt;
    ''' &lt;Sql Relation="true"&gt;ALTER TABLE ... FOREIGN KEY ...&lt;/Sql&gt;&lt;/Version&gt;...&lt;/DBDefinition&gt;
    ''' AllTables kennzeichnet eine Version, die alle Tabellen anlegt.
    ''' </summary>
    Public Class DBDefinitionFile

        Private ReadOnly _versions As New List(Of DBVersion)

        Public Sub New(ByVal filePath As String)
            Load(XDocument.Load(filePath))
        End Sub

        Public Sub New(ByVal data As Byte())
            Using stream As New MemoryStream(data)
                Load(XDocument.Load(stream))
            End Using
        End Sub

        Private Sub Load(ByVal doc As XDocument)
            Name = If(CStr(doc.Root.Attribute("Name")), "")
            For Each ver In doc.Root.Elements("Version")
                _versions.Add(New DBVersion(CInt(ver.Attribute("Nr").Value),
                                            String.Equals(CStr(ver.Attribute("AllTables")), "true", StringComparison.OrdinalIgnoreCase),
                                            ver.Elements("Sql").Where(Function(s) Not IsRelation(s)).Select(Function(s) s.Value).ToList(),
                                            ver.Elements("Sql").Where(Function(s) IsRelation(s)).Select(Function(s) s.Value).ToList()))
            Next
        End Sub

        Private Shared Function IsRelation(ByVal sql As XElement) As Boolean
            Return String.Equals(CStr(sql.Attribute("Relation")), "true", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Name der Definition; unter ihm führt die Datenbank deren Versionen.
        ''' </summary>
        Public Property Name As String

        Public ReadOnly Property Versions As IList(Of DBVersion)
            Get
                Return _versions.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' Die höchste Version, die alle Tabellen anlegt; Nothing, wenn es keine gibt.
        ''' </summary>
        Public ReadOnly Property LastVersionWithAllTables As DBVersion
            Get
                Return _versions.Where(Function(itm) itm.AllTables).OrderBy(Function(itm) itm.Nr).LastOrDefault()
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Eine Schema-Version: ihre Nummer und ihre SQL-Anweisungen.
    ''' </summary>
    Public Class DBVersion

        Friend Sub New(ByVal nr As Integer, ByVal allTables As Boolean, ByVal statements As IList(Of String), ByVal relationStatements As IList(Of String))
            Me.Nr = nr
            Me.AllTables = allTables
            Me.Statements = statements
            Me.RelationStatements = relationStatements
        End Sub

        Public ReadOnly Property Nr As Integer
        Public ReadOnly Property AllTables As Boolean
        Public ReadOnly Property Statements As IList(Of String)
        Public ReadOnly Property RelationStatements As IList(Of String)

    End Class

End Namespace
