' Keeps a table of browser filters in a database and reads and writes its rows through the
' provider abstraction. Each method opens its own connection from the stored provider and
' connection string, runs SQL text taken from SqlStrings, and closes the connection again.
' CheckFiltersTable creates the table when it is missing, or runs the update script when the
' column count is off. Writes run inside a transaction that is rolled back before the exception is
' rethrown. String values are spliced into the SQL text with single quotes doubled.
Imports System.Data.Common
Imports Ixtelix.Data.Core

''' <summary>
''' <see cref="BrowserFilter"/>
''' </summary>
Public NotInheritable Class DBFilterMigHelper
	''' <summary>
	''' Provider used to create every connection and command; the constructor rejects
	''' ProviderName.None.
	''' </summary>
	Private ReadOnly provider As ProviderName
	Private ReadOnly connectionString As String

	''' <summary>
	''' Both arguments are validated here so later methods use them without checks; a blank or
	''' whitespace-only connection string also raises ArgumentNullException.
	''' </summary>
	Public Sub New(ByVal provider As ProviderName, ByVal connectionString As String)
		If (provider = ProviderName.None) Then
			Throw New ArgumentException("Es wurde kein Provider angegeben.", "provider")
		End If
		If String.IsNullOrWhiteSpace(connectionString) Then
			Throw New ArgumentNullException("connectionString")
		End If
		Me.provider = provider
		Me.connectionString = connectionString
	End Sub

	''' <summary>
	''' If the existence query returns Nothing or DBNull, the create script runs; otherwise the
	''' column count is read and, when it is anything other than 9, the update script runs.
	''' </summary>
	Public Sub CheckFiltersTable()
		Using connection As DbConnection = Me.provider.CreateDbConnection(Me.connectionString)

			Dim transaction As DbTransaction = Nothing
			Try
				connection.Open()
				Dim command As DbCommand = Me.provider.CreateDbCommand(connection)
				command.CommandType = CommandType.Text

				command.CommandText = SqlStrings.ExistsTable
				Dim result As Object = command.ExecuteScalar()
				If (result Is Nothing OrElse DBNull.Value.Equals(result)) Then
					transaction = connection.BeginTransaction()
					' The script is split at lines consisting of GO, in any case and with
					' surrounding whitespace, so each batch is sent as its own command; blank
					' pieces left by the split are skipped.
					Dim statements As New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(
						Text.RegularExpressions.Regex.Split(SqlStrings.CreateDBBrowserFiltersTable, "^\s*GO\s*|\r\n$", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Multiline))
					For Each statement As String In statements
						If Not String.IsNullOrWhiteSpace(statement) Then
							command = Me.provider.CreateDbCommand(connection)
							command.Transaction = transaction
							command.CommandType = CommandType.Text
							command.CommandText = statement
							result = command.ExecuteNonQuery()
						End If
					Next
					transaction.Commit()
				Else
					'#region Tabellenspaltenanzahl prüfen
					Dim helper As New DbConnectionStringHelper(Me.provider, Me.connectionString)
					command.CommandText = String.Format(SqlStrings.GetColCount, helper.Database)
					result = command.ExecuteScalar()
					If (result IsNot Nothing AndAlso Not DBNull.Value.Equals(result)) Then
						Dim colCount As Integer = CInt(result)
						' A missing or DBNull count skips the update; for example a count of 9
						' does nothing, while 7 or 10 runs the update script.
						If colCount <> 9 Then
							'Neue Spalten dazu
							transaction = connection.BeginTransaction()
							Dim statements As New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(
								Text.RegularExpressions.Regex.Split(SqlStrings.UpdateDBBrowserFiltersTable, "^\s*GO\s*|\r\n$", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Multiline))
							For Each statement As String In statements
								If Not String.IsNullOrWhiteSpace(statement) Then
									command = Me.provider.CreateDbCommand(connection)
									command.Transaction = transaction
									command.CommandType = CommandType.Text
									command.CommandText = statement
									result = command.ExecuteNonQuery()
								End If
							Next
							transaction.Commit()
						End If
					End If
					'#end region
				End If
				connection.Close()
			Catch ex As Exception
				' The transaction is only set once a script is about to run, so failures while
				' opening or querying are rethrown without a rollback; Throw alone keeps the
				' original stack trace.
				If transaction IsNot Nothing Then
					transaction.Rollback()
				End If
				Throw
			End Try
		End Using
	End Sub

	''' <summary>
	''' Returns False without touching the database for Nothing or an empty key; otherwise True only
	''' when exactly one row was deleted, so a key with no matching row gives False.
	''' </summary>
	Friend Function DeleteFilter(ByVal filter As BrowserFilter) As Boolean
		If (filter Is Nothing) Then
			Return False
		End If

		If (filter.Key = Guid.Empty) Then
			Return False
		End If

		Dim result As Integer = 0
		Using connection As DbConnection = Me.provider.CreateDbConnection(Me.connectionString)
			Dim transaction As DbTransaction = Nothing
			Try
				connection.Open()
				Dim statement As String = String.Format(SqlStrings.DeleteBrowserFilter, filter.Key)
				transaction = connection.BeginTransaction()
				Dim command As DbCommand = Me.provider.CreateDbCommand(connection)
				command.Transaction = transaction
				command.CommandType = CommandType.Text
				command.CommandText = statement
				result = command.ExecuteNonQuery()
				transaction.Commit()
				connection.Close()
			Catch ex As Exception
				If transaction IsNot Nothing Then
					transaction.Rollback()
				End If
				Throw
			End Try
		End Using

		Return (result = 1)
	End Function

	''' <summary>
	''' A blank browserObject adds no condition, while userLogin filters whenever it is not Nothing,
	''' so an empty string matches rows with an empty login. Example: "A'B" and "x" give
	''' [BrowserObject] = 'A''B' AND [Userlogin] = 'x'.
	''' </summary>
	Friend Function GetBrowserFilters(ByVal browserObject As String, ByVal userLogin As String) As List(Of BrowserFilter)
		Dim result As New List(Of BrowserFilter)

		Dim strSql As String = ""

		If Not String.IsNullOrWhiteSpace(browserObject) Then
			strSql += String.Format("[BrowserObject] = '{0}'", browserObject.Replace("'", "''"))
		End If
		If (userLogin IsNot Nothing) Then
			If Not String.IsNullOrWhiteSpace(strSql) Then
				strSql += " AND "
			End If
			strSql += String.Format("[Userlogin] = '{0}'", userLogin.Replace("'", "''"))
		End If

		Dim strOrderBy As String = "[Userlogin] DESC, [Filtername]"

		Using connection As DbConnection = Me.provider.CreateDbConnection(Me.connectionString)
			Try
				connection.Open()
				Dim statement As String = SqlStrings.GetBrowserFilters
				' ORDER BY is only appended together with WHERE, so with neither argument set the
				' rows come back in whatever order the database returns them.
				If Not String.IsNullOrWhiteSpace(strSql) Then
					statement += String.Format(" WHERE {0} ORDER BY {1}", strSql, strOrderBy)
				End If
				Dim command As DbCommand = Me.provider.CreateDbCommand(connection)
				command.CommandType = CommandType.Text
				command.CommandText = statement
				' Text columns go through ToString, so DBNull becomes an empty string; Guid.Parse,
				' CBool and CDate throw on values they cannot convert, which aborts the whole
				' read.
				Using dr As DbDataReader = command.ExecuteReader
					While (dr.Read)
						Dim item As New BrowserFilter
						item.Key = Guid.Parse(dr.Item("Key").ToString)
						item.FilterName = dr.Item("Filtername").ToString
						item.BrowserObject = dr.Item("BrowserObject").ToString
						item.SearchString = dr.Item("SearchString").ToString
						item.FilterString = dr.Item("FilterString").ToString
						item.IsDefault = CBool(dr.Item("IsDefault"))
						item.Userlogin = dr.Item("Userlogin").ToString
						item.DateEdited = CDate(dr.Item("DateEdited"))
						item.UserEdited = dr.Item("UserEdited").ToString
						result.Add(item)
					End While
					dr.Close()
				End Using

				connection.Close()
			Catch ex As Exception
				Throw
			End Try
		End Using

		Return result
	End Function

	''' <summary>
	''' Nothing text fields are written as empty strings with quotes doubled; only key, name,
	''' browser object, search string, filter string and login are passed to the statement. Returns
	''' True when exactly one row was inserted.
	''' </summary>
	Friend Function Add(ByVal newFilter As BrowserFilter) As Boolean
		Dim result As Integer = 0
		Using connection As DbConnection = Me.provider.CreateDbConnection(Me.connectionString)
			Dim transaction As DbTransaction = Nothing
			Try
				connection.Open()
				Dim statement As String = String.Format(SqlStrings.AddBrowserFilter, newFilter.Key,
					If(newFilter.FilterName, "").Replace("'", "''"),
					If(newFilter.BrowserObject, "").Replace("'", "''"),
					If(newFilter.SearchString, "").Replace("'", "''"),
					If(newFilter.FilterString, "").Replace("'", "''"),
					If(newFilter.Userlogin, "").Replace("'", "''"))
				transaction = connection.BeginTransaction()
				Dim command As DbCommand = Me.provider.CreateDbCommand(connection)
				command.Transaction = transaction
				command.CommandType = CommandType.Text
				command.CommandText = statement
				result = command.ExecuteNonQuery()
				transaction.Commit()
				connection.Close()
			Catch ex As Exception
				If transaction IsNot Nothing Then
					transaction.Rollback()
				End If
				Throw
			End Try
		End Using

		Return (result = 1)
	End Function

	''' <summary>
	''' Sets the default flag of the filter with this key and, when it becomes the default, runs a
	''' second statement for the same browser object and login in the same transaction, so both
	''' commit or roll back together; only the first statement's row count decides the result.
	''' </summary>
	Friend Function Update(ByVal browserObject As String, ByVal key As Guid, ByVal isDefault As Boolean, ByVal userLogin As String) As Boolean
		Dim result As Integer = 0
		Using connection As DbConnection = Me.provider.CreateDbConnection(Me.connectionString)
			Dim transaction As DbTransaction = Nothing
			Try
				connection.Open()
				Dim statement As String = String.Format(SqlStrings.UpdateFilterValues, isDefault, key)
				transaction = connection.BeginTransaction()
				Dim command As DbCommand = Me.provider.CreateDbCommand(connection)
				command.Transaction = transaction
				command.CommandType = CommandType.Text
				command.CommandText = statement
				result = command.ExecuteNonQuery()
				If (isDefault) Then
					command.CommandText = String.Format(SqlStrings.UpdateNonDefaultFilters, If(browserObject, "").Replace("'", "''"), key, If(userLogin, "").Replace("'", "''"))
					command.ExecuteNonQuery()
				End If
				transaction.Commit()
				connection.Close()
			Catch ex As Exception
				If transaction IsNot Nothing Then
					transaction.Rollback()
				End If
				Throw
			End Try
		End Using

		Return (result = 1)
	End Function
End Class
