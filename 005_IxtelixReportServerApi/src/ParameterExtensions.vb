Imports System.Data.Common
Imports System.Globalization
Imports Ixtelix.Data.Core
Imports Ixtelix.Data
Imports Ixtelix.Data.Info

''' <summary>
''' Loads, builds and tests the SQL behind report parameter selection lists, and converts parameter
''' type codes into DbType values and typed values.
''' </summary>
Friend Module ParameterExtensions
    ''' <summary>
    ''' Column aliases used by the generated SELECT, so the table returned by GetItemsSource always
    ''' has these two columns.
    ''' </summary>
    Public Const cSELECTEDVALUEPATH As String = "ValueMember"
    Public Const cDISPLAYMEMBERPATH As String = "DisplayMember"

    ''' <summary>Erzeugt die ItemsSource eines <see cref="Parameter"/> Object.</summary>
    ''' <returns>Enthält eine DataTable mit Daten für die "ItemsSource"; der Wert als "ValueMember",
    ''' die Anzeige als "DisplayMember".</returns>
    <Runtime.CompilerServices.Extension>
    Public Function GetItemsSource(parameter As Parameter) As DataTable

        If parameter Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameter))
        End If

        ' A parameter with no type or no details has no item source, and Nothing is returned
        ' instead of an empty table.
        If parameter.ParameterType Is Nothing Then
            Return Nothing
        End If

        If parameter.ParameterDetails.Count = 0 Then
            Return Nothing
        End If

        Dim table As DataTable = Nothing

        Try


            ' Only the cSqlDetail value of either enum loads data. Every other type skips the
            ' Select and returns Nothing.
            Select Case parameter.ParameterType.ParType
                Case CRParTypeEnum.cSqlDetail,
                     CRParDetailEnum.cSqlDetail

                    Dim provider As ProviderName = parameter.Manager.RepDataProviderName
                    ' This exception is raised inside the Try, so callers receive it wrapped in
                    ' the InvalidOperationException thrown below.
                    If provider = ProviderName.Default Then
                        Throw New InvalidOperationException("Es wurde kein Provider angegeben.")
                    End If

                    Dim connectionString As String = parameter.Manager.RepDataConnectionString

                    ' The adapter, connection and command all come from the same provider and are
                    ' disposed together. Fill opens and closes the connection itself because it is
                    ' not opened here.
                    Using adapter As DbDataAdapter = DbProviderExtensions.CreateDbDataAdapter(provider),
                          connection As DbConnection = DbProviderExtensions.CreateDbConnection(provider, connectionString),
                          command As DbCommand = DbProviderExtensions.CreateDbCommand(provider, connection)
                        command.CommandType = CommandType.Text
                        ' Unwrapped SQL is used for execution; wrapping only affects layout.
                        command.CommandText = parameter.CreateSqlString(False)
                        adapter.SelectCommand = command
                        adapter.AcceptChangesDuringFill = True

                        'Parameter hinzufügen
                        For Each param As DbParameter In GetParameters(parameter, provider)
                            adapter.SelectCommand.Parameters.Add(param)
                        Next

                        ' The invariant locale keeps the table's sorting and comparisons
                        ' independent of the server's culture.
                        table = New DataTable() With {.TableName = "ItemsSource", .Locale = CultureInfo.InvariantCulture}
                        adapter.Fill(table)
                    End Using
            End Select

        Catch ex As Exception
            ' Every failure, including a missing provider, a bad connection or a bad SQL
            ' statement, reaches the caller as this exception with the original error as
            ' InnerException.
            Throw New InvalidOperationException("GetItemsSource - Fehler beim erstellen der ItemsSource.", ex)
        End Try

        Return table
    End Function

    ''' <summary>Erzeugt die Parameter Liste für ein übergebene Parameter.
    ''' Erzeugt die Parameter mit dem DbProvider.</summary>
    ''' <param name="parameter">Bestimmt über welches Parameter die Parameterliste erstellt werden soll.</param>
    ''' <param name="provider">Gibt de <see cref="ProviderName"/> an.</param>
    ''' <returns>Enthält eine <see cref="List"/> mit einem <see cref="DbParameter"/>.</returns>
    Private Function GetParameters(parameter As Parameter, provider As ProviderName) As List(Of DbParameter)

        If parameter Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameter))
        End If

        If provider = ProviderName.Default Then
            Throw New ArgumentException("Es wurde kein Provider angegeben.", NameOf(provider))
        End If

        Dim parameterList As New List(Of DbParameter)

        If parameter.ParameterType Is Nothing Then
            Return parameterList
        End If

        ' Accepts the cSqlDetail value of either enum, the same types that CreateSqlString builds
        ' SQL for.
        If parameter.ParameterType.ParType <> CRParTypeEnum.cSqlDetail AndAlso
           parameter.ParameterType.ParType <> CRParDetailEnum.cSqlDetail Then
            Return parameterList
        End If

        If parameter.ParameterDetails.Count = 0 Then
            Return parameterList
        End If

        ' The selections are read from ParameterDetail, the same object CreateSqlString builds the
        ' WHERE clause from.
        If parameter.ParameterDetail.ParamDetSelections.Count = 0 Then
            Return parameterList
        End If

        For Each paramDetsel As ParamDetSelection In parameter.ParameterDetail.ParamDetSelections
            ' Only selections whose value is a key in Manager.Variables, such as "@Year", produce
            ' a parameter. Literal values are already inlined in the SQL.
            If parameter.Manager.Variables.ContainsKey(paramDetsel.SelReturnVal) Then
                Dim newDBColumn As ShemaColumn = paramDetsel.Manager.RepDataDBInfo.GetColumn(parameter.ParameterDetail.DetTable, paramDetsel.SelFieldName)
                Dim param As DbParameter = DbProviderExtensions.CreateDbParameter(provider)
                ' The DbType comes from the column's schema type. When the column is unknown, the
                ' varchar mapping is used, matching the Varchar cast in the WHERE clause.
                If newDBColumn IsNot Nothing Then
                    param.DbType = CType(parameter.Manager.RepDataDBInfo.GetProviderDbType(newDBColumn.DataType), DbType)
                Else
                    param.DbType = CType(parameter.Manager.RepDataDBInfo.GetProviderDbType("varchar"), DbType)
                End If
                ' SqlClient binds by name, so the "@" variable name is used. Other providers get
                ' "?" and bind by position.
                If provider = ProviderName.SqlClient Then
                    param.ParameterName = paramDetsel.SelReturnVal
                Else
                    param.ParameterName = "?"
                End If
                param.Value = parameter.Manager.Variables.Item(paramDetsel.SelReturnVal)
                parameterList.Add(param)
            End If
        Next


        Return parameterList
    End Function

    ''' <summary>Erzeugt ein SQL-Select-String eines <see cref="Parameter"/> Object.</summary>
    ''' <returns>Enthält einen SQL-Statement als <see cref="String"/>.</returns>
    <Runtime.CompilerServices.Extension>
    Public Function CreateSqlString(parameter As Parameter, Optional wrapText As Boolean = False) As String

        If parameter Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameter))
        End If

        If parameter.ParameterType Is Nothing Then
            Return ""
        End If

        Select Case parameter.ParameterType.ParType
            Case CRParTypeEnum.cSqlDetail,
                 CRParDetailEnum.cSqlDetail

                ' A SQL-detail type without a detail produces no SQL rather than an error.
                If parameter.ParameterDetail Is Nothing Then
                    Return ""
                End If

                Return ParameterDetailExtensions.CreateSqlStmntForTableCbo(parameter.ParameterDetail, wrapText)

            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>Testet ein <see cref="Parameter"/> Object.</summary>
    ''' <returns>True wenn erfolgreich; sonst False. Der Fehlertext wird in errorText zurückgegeben.</returns>
    <Runtime.CompilerServices.Extension>
    Public Function TestSqlString(parameter As Parameter, ByRef errorText As String) As Boolean

        If parameter Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameter))
        End If

        'Sql-String erstellen
        Dim sqlString As String = parameter.CreateSqlString(False)
        ' A parameter without SQL has nothing to test and counts as successful.
        If String.IsNullOrWhiteSpace(sqlString) Then Return True
        Dim connectionString As String = ""
        Dim provider As ProviderName
        ' Picks the connection matching the parameter type: the manager's main connection for
        ' detail types and the report data connection for SQL-detail types. Any other type leaves
        ' the provider at its default and the connection string empty.
        Select Case parameter.ParameterType.ParType
            Case CRParDetailEnum.cDetail,
                 CRParDetailEnum.cDetailIndex
                provider = parameter.Manager.ProviderName
                connectionString = parameter.Manager.ConnectionString

            Case CRParDetailEnum.cSqlDetail,
                 CRParTypeEnum.cSqlDetail
                provider = parameter.Manager.RepDataProviderName
                connectionString = parameter.Manager.RepDataConnectionString
        End Select

        ' GetParameters runs outside any Try, so a provider still at Default throws
        ' ArgumentException instead of returning False.
        Return TestSqlString(parameter.DisplayName, provider, connectionString, sqlString, GetParameters(parameter, provider), errorText)
    End Function

    ''' <summary>Testet den Sql-String
    ''' </summary>
    Private Function TestSqlString(paramName As String, provider As ProviderName, connStr As String, sqlStr As String, parameters As IEnumerable(Of DbParameter), ByRef errorText As String) As Boolean
        ' Runs the statement once as a scalar query. The result is discarded, and only whether the
        ' execution throws decides success.
        Dim succeded As Boolean = True
        Dim errText As String = ""
        Try
            Using connection As DbConnection = DbProviderExtensions.CreateDbConnection(provider, connStr)
                Dim firstValue As Object = DbProviderExtensions.ExecuteScalar(provider, sqlStr, connection, Nothing, 30, parameters)
            End Using
        Catch ex As Exception
            ' The error text is the localized message naming the parameter, a line break, and then
            ' the exception message. On success, errorText is set to "".
            errText = String.Format(RptSrvApiStrings.ErrorSQLTestFailed, paramName) + vbNewLine
            errText += ex.Message
            succeded = False
        End Try
        errorText = errText
        Return succeded
    End Function

    ''' <summary>Returns the <see cref="DbType"/> of the parameter.
    ''' </summary>
    ''' <param name="parameter"> Parameter </param>
    <Runtime.CompilerServices.Extension>
    Public Function GetParamType(parameter As Parameter) As DbType
        If parameter Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameter))
        End If
        Dim repParameterType As DbType
        ' ParCrType is interpreted as a CRParTypeEnum code. Date, time and datetime all map to
        ' DateTime, and any unlisted code maps to Object.
        Select Case CType(parameter.ParCrType, CRParTypeEnum)
            Case CRParTypeEnum.cInteger
                repParameterType = DbType.[Int32]
            Case CRParTypeEnum.cFloat
                repParameterType = DbType.[Single]
            Case CRParTypeEnum.cBoolean
                repParameterType = DbType.[Boolean]
            Case CRParTypeEnum.cDate,
                 CRParTypeEnum.cTime, CRParTypeEnum.cDateTime
                repParameterType = DbType.DateTime
            Case CRParTypeEnum.cString
                repParameterType = DbType.[String]
            Case Else
                repParameterType = DbType.[Object]
        End Select
        Return repParameterType
    End Function

    ''' <summary>Wandelt einen Wert anhand des crParType um.</summary>
    ''' <typeparam name="T"> Type </typeparam>
    ''' <param name="crParType"> Hier wird der ParType hineingegeben sobald eine Änderung im Value entstanden ist
    ''' -> 0 -> int
    ''' -> 1 -> double
    ''' -> 2 -> bool
    ''' -> 3, 5, 6 -> DateTime
    ''' -> 4 -> String
    ''' => sonst keine Umwandlung</param>
    ''' <param name="value"> Value </param>
    ''' <param name="convertedValue"> ConvertedValue </param>
    <Runtime.CompilerServices.Extension>
    Public Function TryParseToParamType(Of T)(crParType As Integer, value As Object, ByRef convertedValue As T) As Boolean
        Dim tmpValue As String

        ' Null becomes "", which fails every parse below except the string case, which returns "".
        If value IsNot Nothing Then
            tmpValue = value.ToString
        Else
            tmpValue = ""
        End If

        Select Case CType(crParType, CRParTypeEnum)
            'Integer
            Case CRParTypeEnum.cInteger
                Dim newValue As Integer
                ' The parse uses the current culture. CTypeDynamic then converts the parsed value
                ' to T at run time and throws InvalidCastException if T cannot hold it.
                If Integer.TryParse(tmpValue, newValue) Then
                    convertedValue = CTypeDynamic(Of T)(newValue)
                    Return True
                Else
                    convertedValue = Nothing
                    Return False
                End If

                'Double
            Case CRParTypeEnum.cFloat
                Dim newValue As Double
                If Double.TryParse(tmpValue, newValue) Then
                    convertedValue = CTypeDynamic(Of T)(newValue)
                    Return True
                Else
                    convertedValue = Nothing
                    Return False
                End If

                'Bool
            Case CRParTypeEnum.cBoolean

                ' Numeric text is handled first. CInt rounds, so "1" and "-1" give True, "0" and
                ' "0.4" give False, and "2" or "1.5" (rounded to 2) fail.
                If IsNumeric(tmpValue) Then
                    Dim newValue As Boolean
                    If CInt(tmpValue) = 1 OrElse CInt(tmpValue) = -1 Then
                        newValue = True
                    ElseIf CInt(tmpValue) = 0 Then
                        newValue = False
                    Else
                        convertedValue = Nothing
                        Return False
                    End If
                    convertedValue = CTypeDynamic(Of T)(newValue)
                    Return True
                End If

                Dim newBoolValue As Boolean
                ' Non-numeric text must be "True" or "False", in any letter case.
                If Boolean.TryParse(tmpValue, newBoolValue) Then
                    convertedValue = CTypeDynamic(Of T)(newBoolValue)
                    Return True
                Else
                    convertedValue = Nothing
                    Return False
                End If

                'Time
            Case CRParTypeEnum.cDate,
                 CRParTypeEnum.cTime, CRParTypeEnum.cDateTime
                Dim newValue As DateTime
                ' Dates are parsed with the current culture, so the same text can succeed or fail
                ' depending on the server's settings.
                If DateTime.TryParse(tmpValue, newValue) Then
                    convertedValue = CTypeDynamic(Of T)(newValue)
                    Return True
                Else
                    convertedValue = Nothing
                    Return False
                End If

            Case CRParTypeEnum.cString
                convertedValue = CTypeDynamic(Of T)(tmpValue)
                Return True

            Case Else
                convertedValue = Nothing
                Return False
        End Select
    End Function

    ''' <summary> Überprüft ob es sich um eine Variable handelt oder nicht.</summary>
    ''' <param name="value"> Zu überprüfender Inhalt.</param>
    ''' <returns> True/False </returns>
    <Runtime.CompilerServices.Extension>
    Public Function IsVariable(value As String) As Boolean
        ' Only a leading "@" marks a variable; blank text is never one.
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If
        If value.StartsWith("@") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>Überprüft ob die Variable in der <see cref="Variables"/> Collection enthalten ist.</summary>
    ''' <param name="value"> Zu überprüfender Inhalt.</param>
    ''' <returns> True/False </returns>
    <Runtime.CompilerServices.Extension>
    Public Function IsValidVariable(variables As Variables, value As String) As Boolean
        If variables Is Nothing Then
            Throw New ArgumentNullException(NameOf(variables))
        End If
        ' Blank text and non-variable values always count as valid. A variable is valid only if
        ' its full name, including the "@", is a key, which is the same key GetParameters looks
        ' up.
        If String.IsNullOrWhiteSpace(value) Then
            Return True
        End If
        If IsVariable(value) Then
            Return variables.ContainsKey(value)
        End If
        Return True
    End Function

End Module
