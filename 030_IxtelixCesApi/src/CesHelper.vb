Imports System.Data.Odbc
Imports System.Text
Imports System.Windows.Forms
Imports Ixtelix.Data
Imports Ixtelix.Data.Core

''' <summary>
''' Module state below is shared by every caller, so the wait cursor is one flag for the whole
''' process, not one per call.
''' </summary>
Public Module CesHelper
	Private origCursor As Cursor
	''' <summary>
	''' Guards SetWaitCursor and RemoveWaitCursor so nested calls do not overwrite the saved
	''' cursor; the first RemoveWaitCursor restores it, because nesting is not counted.
	''' </summary>
	Private waitCursorActive As Boolean

	''' <summary>
	''' Erstellt ein Demo Profil, 
	''' wenn die Ces Konfiguration nicht vorhanden ist.
	''' </summary>
	''' <param name="product">Produkt für Demo ((K)ore / (A)nbu)</param>
	''' <returns>True wenn Profil erstellt wurde oder schon Profile vorhanden sind, False bei Fehler.</returns>
	Public Function CreateDemoProfileWhenMissing(product As Products) As Boolean
		' Read outside the Try, so an exception from the registry lookup reaches the caller
		' instead of the message box.
		Dim cesFilePath As String = CesFile.GetCesPathFromRegistry

		Try
			' A missing path is treated as an error: the message box shows it and the function
			' returns False.
			If String.IsNullOrWhiteSpace(cesFilePath) Then
				Throw New InvalidOperationException("Kein Pfad zur Ces-Datei gefunden.")
			End If

			' Daten holen (Ces Produkt Name, Demo Profil Name)
			Dim cesProductName As String
			Dim demoProfileName As String
			Select Case product
				Case Products.Kore
					cesProductName = "Obolus"
					demoProfileName = "DemoKore"
				Case Products.Anbu
					cesProductName = "Columna"
					demoProfileName = "DemoAnbu"
				Case Else
					Throw New InvalidOperationException("Ungültiges Produkt")
			End Select
			' Ces-File lesen
			Dim cesFileData As CesFile = New CesFile(cesFilePath)
			Dim profiles = cesFileData(product)
			' Any existing profile for this product counts as success; the demo profile is
			' only created when the product has no profiles at all.
			If profiles.Count > 0 Then Return True
			' Existiert das Demo Profile bereits ?
			If profiles(demoProfileName) IsNot Nothing Then Return True

			' Neu erstellen
			' Pfad der DB
			Dim dbPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
				"Ixtelix", cesProductName, "db")
			' CreateDirectory also creates the missing Ixtelix and product folders above it.
			If Not System.IO.Directory.Exists(dbPath) Then
				System.IO.Directory.CreateDirectory(dbPath)
			End If

			Dim reportsPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
				"Ixtelix", cesProductName, "rpt")
			If Not System.IO.Directory.Exists(reportsPath) Then
				System.IO.Directory.CreateDirectory(reportsPath)
			End If

			' Neues Profile erstellen
			Dim newProfile = New CesProfile(cesFileData) With
				{
					.Name = demoProfileName,
					.ProductId = product,
					.DBType = DatabaseType.SqlAnywhere,
					.IsDefault = True,
					.CanCreateDB = True,
					.DBName = demoProfileName,
					.DBPath = dbPath,
					.DBUser = "DBA",
					.DBPassword = "SQL",
					.ReportsPath = reportsPath
				}

			' Only Kore profiles get a bab folder and BabPath; Anbu profiles leave BabPath
			' unset.
			If product = Products.Kore Then
				Dim babPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
					"Ixtelix", cesProductName, "bab")
				If Not System.IO.Directory.Exists(babPath) Then
					System.IO.Directory.CreateDirectory(babPath)
				End If
				newProfile.BabPath = babPath
			End If

			' Add throws an ArgumentException if the name already exists, compared
			' case-insensitively; the outer Catch turns that into a message box and False.
			cesFileData.Profiles.Add(newProfile)
			' Saved before the database exists, so the profile stays in the file even if the
			' database cannot be created. Status is only set and saved again after success.
			cesFileData.Save()

			' DB erstellen
			If CreateAnyDb(newProfile) Then
				newProfile.Status = StatusType.Successfully
				cesFileData.Save()
			End If

			' Also reached when CreateAnyDb returned False; the profile is then kept, but
			' without the Successfully status.
			Return True

		Catch ex As Exception
			' Every exception ends here, including ArgumentNullException or
			' InvalidOperationException thrown by CreateAnyDb; nothing is rethrown.
			MessageBox.Show(ex.Message, "Demo Profil erstellen - Fehler",
				MessageBoxButtons.OK, MessageBoxIcon.Warning)
			Return False
		End Try

	End Function


#Region "Create/Delete - Data Base (Common)"
	''' <summary>
	''' Erstellt eine Datenbank
	''' </summary>
	''' <param name="cesProfile">Ces Profile</param>
	''' <param name="dbUser">Benutzer Name</param>
	''' <param name="dbPassword">Benutzer Passwort</param>
	''' <returns>True, wenn alles ok ist, sonst false</returns>
	Friend Function CreateDb(cesProfile As CesProfile, dbUser As String, dbPassword As String) As Boolean
		' Stays False unless both CREATE and ALTER succeed.
		CreateDb = False
		If cesProfile Is Nothing Then Throw New ArgumentNullException("cesProfile")

		' Connects to master, not to the profile's database, which does not exist yet for
		' CREATE and must not be the current database for DROP.
		Dim connStr As String = cesProfile.GetConnectionString(dbUser, dbPassword, "master")
		Using conn As New OdbcConnection(connStr)
			Try
				SetWaitCursor()

				' Verbindung wurde evtl. im Conn-Test geöffnet
				If conn.State = ConnectionState.Open Then
					conn.Close()
				End If

				conn.Open()

				' Closing brackets are doubled so the name stays one bracketed identifier,
				' e.g. "a]b" becomes [a]]b].
				Dim cmdText As String = "CREATE DATABASE [" & Replace(cesProfile.DBName, "]", "]]") & "]"
				Dim cmd As New OdbcCommand(cmdText, conn)
				cmd.ExecuteNonQuery()

				' If this fails, the database has already been created but the result is still
				' False.
				cmdText = "ALTER DATABASE [" & Replace(cesProfile.DBName, "]", "]]") & "] SET RECOVERY SIMPLE"
				cmd = New OdbcCommand(cmdText, conn)
				cmd.ExecuteNonQuery()
				CreateDb = True
			Catch ex As OdbcException
				cesProfile.TestLogs.Add(New TestLog With {.Status = StatusType.Failed, .Text = "DB erstellen fehlgeschlagen", .Message = "Error: " & ex.Message})
				MessageBox.Show(ex.Message.ToString, "DB Erstellen Fehler", MessageBoxButtons.OK, MessageBoxIcon.Warning)
			Finally
				' Runs on every path, so the cursor is restored even after an uncaught
				' exception.
				If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then
					conn.Close()
				End If
				RemoveWaitCursor()
			End Try
		End Using
	End Function

	''' <summary>
	''' Eine Datenbank löschen
	''' </summary>
	''' <param name="cesProfile">Ces Profile</param>
	''' <param name="dbUser">Benutzer Name</param>
	''' <param name="dbPassword">Benutzer Passwort</param>
	''' <returns>True, wenn alles ok ist, sonst false</returns>
	Friend Function DeleteDb(cesProfile As CesProfile, dbUser As String, dbPassword As String) As Boolean
		DeleteDb = False
		If cesProfile Is Nothing Then Throw New ArgumentNullException("cesProfile")

		Dim connStr = cesProfile.GetConnectionString(dbUser, dbPassword, "master")
		Using conn As New Odbc.OdbcConnection(connStr)
			Try
				SetWaitCursor()
				' Verbindung wurde evtl. im Conn-Test geöffnet
				If conn.State = ConnectionState.Open Then
					conn.Close()
				End If

				conn.Open()

				' Same bracket escaping as in CreateDb.
				Dim cmdText As String = "DROP DATABASE [" & Replace(cesProfile.DBName, "]", "]]") & "]"
				Dim cmd As New OdbcCommand(cmdText, conn)
				cmd.ExecuteNonQuery()
				DeleteDb = True
			Catch ex As OdbcException
				cesProfile.TestLogs.Add(New TestLog With {.Status = StatusType.Failed, .Text = "DB löschen fehlgeschlagen", .Message = "Error: " & ex.Message})
				MessageBox.Show(ex.Message.ToString, "DB löschen Fehler", MessageBoxButtons.OK, MessageBoxIcon.Warning)
			Finally
				If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then
					conn.Close()
				End If
				RemoveWaitCursor()
			End Try
		End Using
	End Function
#End Region

#Region "Create/Delete - Data Base (Sql Anywhere)"
	''' <summary>
	''' Erstellt eine neue Datenbank
	''' </summary>
	''' <param name="cesProfile">Ces Profile</param>
	''' <returns>True, wenn alles ok ist, sonst false</returns>
	Friend Function CreateAnyDb(cesProfile As CesProfile) As Boolean
		CreateAnyDb = False
		If cesProfile Is Nothing Then Throw New ArgumentNullException("cesProfile")
		' These checks throw before the Try, so the caller sees them and no message box
		' appears.
		If String.IsNullOrWhiteSpace(cesProfile.DBPath) Then Throw New InvalidOperationException("Es wurde kein Pfad zur Datenbankdatei angegeben.")
		If String.IsNullOrWhiteSpace(cesProfile.DBName) Then Throw New InvalidOperationException("Es wurde kein Datenbankname angegeben.")

		' Verbindung zur Temp-DB
		Dim connStr As String = GetAnyTempDBConnectionStr(cesProfile)
		Using conn As New OdbcConnection(connStr)
			Try
				SetWaitCursor()

				Dim fullPath As String = cesProfile.GetAnyDBFullPath()

				' Verbindung wurde evtl. im Conn-Test geöffnet
				If conn.State = ConnectionState.Open Then
					conn.Close()
				End If

				conn.Open()

				' DB erstellen
				Dim sb As New StringBuilder
				sb.Append("CREATE DATABASE '")
				' Backslashes and quotes are doubled for the SQL Anywhere string literal, e.g.
				' C:\db\Demo.db becomes C:\\db\\Demo.db.
				sb.Append(fullPath.Replace("\", "\\").Replace("'", "''"))
				sb.AppendLine("'")
				' Log, case and padding options are fixed when the file is created.
				sb.AppendLine("TRANSACTION LOG ON")
				sb.AppendLine("CASE RESPECT")
				sb.Append("BLANK PADDING ON")
				Dim cmd As New OdbcCommand(sb.ToString, conn)
				cmd.ExecuteNonQuery()

				' DSN für die neue DB anlegen
				GetAnyDBConnectionStr(cesProfile, cesProfile.GetAnyDBFullPath())

				' The preceding call points the profile's DSN at the new file; its return
				' value is not used.
				CreateAnyDb = True
			Catch ex As OdbcException
				cesProfile.TestLogs.Add(New TestLog With {.Status = StatusType.Failed, .Text = "DB erstellen fehlgeschlagen", .Message = "Error: " & ex.Message})
				MessageBox.Show(ex.Message, "DB Erstellen - Fehler", MessageBoxButtons.OK, MessageBoxIcon.Warning)
			Finally
				If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then
					conn.Close()
				End If
				RemoveWaitCursor()
			End Try

		End Using
	End Function

	''' <summary>
	''' Damit sind die Datenbankdatei und die Logdatei gemeint
	''' </summary>
	''' <param name="cesProfile">Ces Profile</param>
	''' <returns>True, wenn alles ok ist, sonst false</returns>
	Friend Function DeleteAnyDb(cesProfile As CesProfile) As Boolean
		DeleteAnyDb = False
		If cesProfile Is Nothing Then Throw New ArgumentNullException("cesProfile")
		If String.IsNullOrWhiteSpace(cesProfile.DBPath) Then Throw New InvalidOperationException("Es wurde kein Pfad zur Datenbankdatei angegeben.")
		If String.IsNullOrWhiteSpace(cesProfile.DBName) Then Throw New InvalidOperationException("Es wurde kein Datenbankname angegeben.")
		Try
			SetWaitCursor()
			' The database file is deleted first; if that throws, the log file is not
			' attempted.
			Dim fullPath As String = cesProfile.GetAnyDBFullPath()
			If System.IO.File.Exists(fullPath) Then
				' Clears a read-only attribute, which would otherwise make File.Delete fail.
				System.IO.File.SetAttributes(fullPath, IO.FileAttributes.Normal)
				System.IO.File.Delete(fullPath)
			End If
			fullPath = cesProfile.GetAnyDBLogFullPath()
			If System.IO.File.Exists(fullPath) Then
				System.IO.File.SetAttributes(fullPath, IO.FileAttributes.Normal)
				System.IO.File.Delete(fullPath)
			End If
			DeleteAnyDb = True
		Catch ex As Exception
			MessageBox.Show(ex.Message.ToString, "DB löschen Fehler", MessageBoxButtons.OK, MessageBoxIcon.Warning)
		Finally
			RemoveWaitCursor()
		End Try
	End Function

	''' <summary>
	''' Some time ago whe had db-file lenght problems with our
	''' old dll. When switching to the new sqlany17 dll the db-
	''' file length reduced massive (just add e.g. 500 records
	''' to the data base and compare the size). But there might
	''' be some problems when a physical logfile is missing.
	''' In such cases delete the logfile and force a new file
	''' with standard name (db-name.log) to be created.
	''' </summary>
	''' <remarks>The logfile name in the .db gets fixed when the
	''' disconnected (does not work via odbc or ado.net).</remarks>
	Friend Sub FixAnyLogfile(cesProfile As CesProfile)
		' Returns silently for other database types, missing profiles or nameless profiles.
		If cesProfile Is Nothing OrElse cesProfile.DBType <> DatabaseType.SqlAnywhere _
			OrElse String.IsNullOrWhiteSpace(cesProfile.DBName) Then Exit Sub
		Dim dbPath As String = cesProfile.GetAnyDBFullPath
		If Not IO.File.Exists(dbPath) Then Exit Sub
		' The expected log sits beside the database with the same base name, e.g.
		' C:\db\DemoKore.db gives C:\db\DemoKore.log.
		Dim logPath As String = System.IO.Path.Combine(
			System.IO.Path.GetDirectoryName(dbPath),
			System.IO.Path.GetFileNameWithoutExtension(dbPath) & ".log"
		)
		' Only acts when that log file is missing; an existing log is left alone.
		If Not IO.File.Exists(logPath) Then
			' Runs through the Empty.db connection and names the target by its file path.
			' There is no Try, so SQL errors propagate to the caller.
			Using conn = Ixtelix.Data.Core.DbProviderExtensions.CreateDbConnection(Ixtelix.Data.Core.ProviderName.SqlAnywhere, GetAnyTempDBConnectionStr(cesProfile)),
				cmd = Ixtelix.Data.Core.DbProviderExtensions.CreateDbCommand(Ixtelix.Data.Core.ProviderName.SqlAnywhere, conn)
				cmd.Connection.Open()
				Dim sqlStr As New Text.StringBuilder
				With sqlStr
					' The log is switched off first so the following statement sets a new log
					' name.
					.Append("ALTER DATABASE '")
					.AppendLine(dbPath.Replace("\", "\\").Replace("'", "''") & "'")
					.Append("MODIFY LOG OFF")
				End With
				cmd.CommandText = sqlStr.ToString
				cmd.ExecuteNonQuery()
				sqlStr.Clear()
				With sqlStr
					.Append("ALTER DATABASE '")
					.AppendLine(dbPath.Replace("\", "\\").Replace("'", "''") & "'")
					.Append("MODIFY TRANSACTION LOG ON ")
					' Only the file name is passed, e.g. 'DemoKore.log', with quotes doubled.
					.Append("'" & System.IO.Path.GetFileName(logPath).Replace("'", "''") & "'")
				End With
				cmd.CommandText = sqlStr.ToString
				cmd.ExecuteNonQuery()
				cmd.Connection.Close()
			End Using
			' Verbindungs string erstellen um neue logdatei zu öffnen / erstellen
			GetAnyDBConnectionStr(cesProfile, cesProfile.GetAnyDBFullPath)
		End If

	End Sub


#End Region

#Region "Sql Anywhere - Connection Strings"
	' Local-Temp-DB (Empty)
	Private Function GetCesTempPath() As String
		' One temp folder for all profiles, created on demand.
		Dim tempPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
			"Ixtelix", "Ces", "Temp")
		If Not System.IO.Directory.Exists(tempPath) Then
			System.IO.Directory.CreateDirectory(tempPath)
		End If
		Return tempPath
	End Function

	Private Function GetAnyTempDBConnectionStr(cesProfile As CesProfile) As String
		' Written from the embedded resource only when missing; an existing Empty.db is reused
		' as it is.
		Dim dbFilePath As String = System.IO.Path.Combine(GetCesTempPath, "Empty.db")
		If Not System.IO.File.Exists(dbFilePath) Then
			System.IO.File.WriteAllBytes(dbFilePath, My.Resources.Resources.EmptyDB)
		End If
		Return GetAnyDBConnectionStr(cesProfile, dbFilePath)
	End Function

	' Custom DB
	Private Function GetAnyDBConnectionStr(cesProfile As CesProfile, dbFilePath As String) As String
		If cesProfile Is Nothing Then Throw New ArgumentNullException("cesProfile")

		'Driver Name abrufen
		Dim driverName As String = cesProfile.GetOdbcDriver
		If String.IsNullOrWhiteSpace(driverName) Then
			Throw New InvalidOperationException("Treibername konnte nicht gefunden werden.")
		End If

		If Not OdbcDataSources.ExistOdbcDriver(driverName) Then
			Throw New InvalidOperationException(String.Format("Der Treiber ""{0}"" konnte nicht gefunden werden, oder wurde nicht installiert. ", driverName))
		End If

		' Name wird nicht verwendet, muss aber trotzdem gesetzt werden
		Dim dbName As String = System.IO.Path.GetFileNameWithoutExtension(dbFilePath)

		' The DSN is named after the profile, not the file, so the temp and the real database
		' use the same DSN name.
		Dim ok = OdbcDataSources.CreateSqlAnywhereOdbcDsn(cesProfile.Name, driverName, "", dbName, dbFilePath,
														  cesProfile.TrustedConnection, cesProfile.GetOdbcDescription, True, True)
		' A failed DSN setup returns an empty string instead of throwing.
		If ok = False Then
			Return ""
		End If
		Dim cBuilder = New OdbcConnectionStringBuilder()
		cBuilder("Dsn") = cesProfile.Name
		' Uses the fixed DBA/SQL login for non-trusted connections, independent of the
		' profile's DBUser and DBPassword.
		If cesProfile.TrustedConnection = False Then
			cBuilder("uid") = "DBA"
			cBuilder("pwd") = "SQL"
		End If
		Return cBuilder.ConnectionString()

	End Function
#End Region

#Region "WaitCursor"
	''' <summary>
	''' Setzt den Mauscursor auf Mauszeiger (wenn das geht)
	''' </summary>
	Public Sub SetWaitCursor()
		Ixtelix.Core.RaiseEventHelper.SafeRaiseEvent(
			Sub()
				If waitCursorActive Then Return
				waitCursorActive = True
				' The current cursor is saved before it is replaced so RemoveWaitCursor can
				' put it back.
				origCursor = Cursor.Current
				Cursor.Current = Cursors.WaitCursor
			End Sub
		)
	End Sub

	''' <summary>
	''' Setzt den Mauscursor auf Standard (wenn das geht)
	''' </summary>
	Public Sub RemoveWaitCursor()
		Ixtelix.Core.RaiseEventHelper.SafeRaiseEvent(
			Sub()
				' Without an active wait cursor this does nothing, so an extra call cannot
				' restore an outdated cursor.
				If waitCursorActive = False Then Return
				waitCursorActive = False
				Cursor.Current = origCursor
			End Sub
		)
	End Sub
#End Region

End Module
