Imports System.Text
Imports System.Data
Imports System.Data.Common
Imports System.ComponentModel
Imports Ixtelix.Data.Core

''' <summary>
''' Reads or writes one binary column of a row that is already stored in the database. The row is
''' located only by its primary key values, through hand-built SQL, not through the DataSet's own
''' update path.
''' </summary>
Friend Module BinaryDataHelper

    ' ************************************************************************
    ''' <summary>
    ''' Liest die binären Daten einer DataRowObject aus der Datenbank.
    ''' </summary>
    ''' <param name="dataRowObject">
    ''' Das Dataobjekt
    ''' </param>
    ''' <param name="dbColumnName">
    ''' Der Name der Spalte in der Datenbank, aus der die binären Daten gelesen werden
    ''' sollen.
    ''' </param>
    ''' <returns>
    ''' Die binären Daten oder die leere Referenz (<see langword="null"/>), wenn keine 
    ''' binären Daten definiert sind.
    ''' </returns>
    ''' <exception cref="ArgumentNullException">
    ''' Wenn <paramref name="dataRowObject"/> die leere Referenz 
    ''' (<see langword="null"/>) ist oder
    ''' <paramref name="dbColumnName"/> die leere Referenz (<see langword="null"/>) ist
    ''' oder wenn <paramref name="dbColumnName"/> ein leerer String ist oder aus Leerzeichen
    ''' besteht.
    ''' </exception>
    ''' <exception cref="InvalidOperationException">
    ''' Wenn der Name der Tabelle in der Datenbank nicht bestimmt werden kann;
    ''' oder das Objekt ist neu; oder das Objekt hat noch nicht gespeicherte 
    ''' Änderungen ausstehend.
    ''' </exception>
    Friend Function ReadBinaryDataCore(ByVal dataRowObject As DataRowObject, dbColumnName As String) As Byte()
        If dataRowObject Is Nothing Then Throw New ArgumentNullException("dataRowObject")
        If String.IsNullOrWhiteSpace(dbColumnName) Then Throw New ArgumentNullException("dbColumnName")

        ' The table name is needed because the statement names the table directly.
        Dim tableName As String = dataRowObject.SourceColumnInfo.TableName
        If String.IsNullOrWhiteSpace(tableName) Then Throw New InvalidOperationException("Der Name der Datenbanktabelle konnte nicht gefunden werden, rep. wurde nicht angegeben.")

        ' A new row has no database record yet. With pending changes, the key values in memory may
        ' not match the stored record, so both cases are rejected before any SQL is built.
        If dataRowObject.IsNew Then Throw New InvalidOperationException("Binärdaten können erst gelesen werden, wenn das neu erstellte Objekt gespeichert wurde.")
        If dataRowObject.HasChanges Then Throw New InvalidOperationException("Binärdaten können erst gelesen werden, wenn ausstehende Änderungen gespeichert wurden.")

        Dim pkValues As Dictionary(Of PropertyDescriptor, Object) = DataRowObjectExtensions.GetPkValues(dataRowObject, Nothing)

        ' Without key values no WHERE clause can be built. The method returns Nothing instead of
        ' reading some arbitrary row.
        If pkValues Is Nothing OrElse pkValues.Count = 0 Then Return Nothing

        Dim sb As New System.Text.StringBuilder

        sb.Append("SELECT ")
        sb.Append("[" & dbColumnName & "]")
        sb.Append(" FROM ")
        sb.Append("[" & tableName & "]")
        sb.Append(" WHERE ")

        Dim sbWhere As New System.Text.StringBuilder
        ' Each key column becomes one bracketed equality, joined with AND. For example, keys Id
        ' and Nr give "SELECT [Data] FROM [Doc] WHERE ([Id] = …) AND ([Nr] = …)".
        For Each pkVal In pkValues
            If sbWhere.Length > 0 Then sbWhere.Append(" AND ")
            sbWhere.Append("(")
            sbWhere.Append("[" & pkVal.Key.GetFieldName & "]")
            sbWhere.Append(" = ")
            sbWhere.Append(Global.Ixtelix.Core.SqlSringHelper.SqlGetValueString(pkVal.Value, pkVal.Key.PropertyType))
            sbWhere.Append(")")
        Next
        sb.Append(sbWhere.ToString)

        Dim res As Object = dataRowObject.DataSet.ExecuteScalar(sb.ToString, 120)

        ' A missing row and a NULL column both give Nothing, so callers cannot tell them apart.
        If res Is Nothing OrElse DBNull.Value.Equals(res) Then Return Nothing

        ' The cast throws if the column does not hold binary data.
        Return CType(res, Byte())
    End Function

    ' ************************************************************************
    ''' <summary>
    ''' Schreib die binären Daten einer Datenzeile (DataRowObject) in die 
    ''' Datenbank.
    ''' </summary>
    ''' <param name="dataRowObject">
    ''' Das Dataobjekt
    ''' </param>
    ''' <param name="dbColumnName">
    ''' Der Name der Spalte in der Datenbank, in die die binären Daten geschrieben
    ''' werden sollen.
    ''' </param>
    ''' <param name="binData">
    ''' Die zu schreibenden binären Daten
    ''' </param>
    ''' <returns>
    ''' <see langword="True"/>, wenn Daten geschrieben wurden;
    ''' ansonsten <see langword="False"/>
    ''' </returns>
    ''' <exception cref="ArgumentNullException">
    ''' Wenn <paramref name="dataRowObject"/> die leere Referenz 
    ''' (<see langword="null"/>) ist oder
    ''' <paramref name="dbColumnName"/> die leere Referenz (<see langword="null"/>) ist
    ''' oder wenn <paramref name="dbColumnName"/> ein leerer String ist oder aus Leerzeichen
    ''' besteht.
    ''' </exception>
    ''' <exception cref="InvalidOperationException">
    ''' Wenn der Name der Tabelle in der Datenbank nicht bestimmt werden kann;
    ''' oder das Objekt ist neu; oder das Objekt hat noch nicht gespeicherte 
    ''' Änderungen ausstehend.
    ''' </exception>
    Friend Function WriteBinaryDataCore(ByVal dataRowObject As DataRowObject, dbColumnName As String, binData As Byte()) As Boolean
        If dataRowObject Is Nothing Then Throw New ArgumentNullException("dataRowObject")
        If String.IsNullOrWhiteSpace(dbColumnName) Then Throw New ArgumentNullException("dbColumnName")

        Dim tableName As String = dataRowObject.SourceColumnInfo.TableName
        If String.IsNullOrWhiteSpace(tableName) Then Throw New InvalidOperationException("Der Name der Datenbanktabelle konnte nicht gefunden werden, rep. wurde nicht angegeben.")

        If dataRowObject.IsNew Then Throw New InvalidOperationException("Binärdaten können erst geschrieben werden, wenn das neu erstellte Objekt gespeichert wurde.")
        If dataRowObject.HasChanges Then Throw New InvalidOperationException("Binärdaten können erst geschrieben werden, wenn ausstehende Änderungen gespeichert wurden.")

        Dim pkValues As Dictionary(Of PropertyDescriptor, Object) = DataRowObjectExtensions.GetPkValues(dataRowObject, Nothing)

        ' Returns False without executing anything when no key values are available.
        If pkValues Is Nothing OrElse pkValues.Count = 0 Then Return False

        Dim dbSet = dataRowObject.DataSet
        ' The command is bound to the DataSet's connection and, if one is active, its transaction,
        ' so the write becomes part of that transaction.
        Using dbCmd As DbCommand = dbSet.ProviderName.CreateDbCommand
            dbCmd.Connection = dbSet.Connection
            If dbSet.Transaction IsNot Nothing Then
                dbCmd.Transaction = dbSet.Transaction
            End If
            Dim param As DbParameter

            Dim countPar As Integer = 0

            Dim sb As New System.Text.StringBuilder
            sb.Append("UPDATE ")
            sb.Append("[" & tableName & "]")
            sb.Append(" SET ")
            sb.Append("[" & dbColumnName & "]")
            sb.Append(" = ")

            '@p1
            countPar = countPar + 1
            ' SqlClient gets named placeholders (@p1, @p2, …). Other providers get positional "?",
            ' which are matched by order only. Parameters must therefore be added in placeholder
            ' order: the data first, then the keys in dictionary order.
            If dbSet.ProviderName = ProviderName.SqlClient Then
                sb.Append("@p" & countPar.ToString)
            Else
                sb.Append("?")
            End If
            param = dbSet.ProviderName.CreateDbParameter
            param.DbType = DbType.Binary
            param.ParameterName = "@p" & countPar.ToString
            ' An empty array is stored as NULL, so reading it back returns Nothing, not an empty
            ' array.
            If binData Is Nothing OrElse binData.Length = 0 Then
                param.Value = DBNull.Value
            Else
                param.Value = binData
            End If
            dbCmd.Parameters.Add(param)

            sb.Append(" WHERE ")
            Dim sbWhere As New System.Text.StringBuilder
            For Each pkVal In pkValues
                If sbWhere.Length > 0 Then sbWhere.Append(" AND ")
                sbWhere.Append("(")
                sbWhere.Append("[" & pkVal.Key.GetFieldName & "]")
                sbWhere.Append(" = ")
                '@p2, @p3, ...
                countPar = countPar + 1
                If dbSet.ProviderName = ProviderName.SqlClient Then
                    sbWhere.Append("@p" & countPar.ToString)
                Else
                    sbWhere.Append("?")
                End If
                ' No DbType is set for key parameters, so the provider infers the type from the
                ' value.
                param = dbSet.ProviderName.CreateDbParameter
                param.ParameterName = "@p" & countPar.ToString
                param.Value = pkVal.Value

                dbCmd.Parameters.Add(param)

                sbWhere.Append(")")
            Next
            sb.Append(sbWhere.ToString)

            dbCmd.CommandType = CommandType.Text
            dbCmd.CommandText = sb.ToString

            ' The connection is opened only if it was closed, and the Finally block closes it only
            ' in that case. A connection the caller already opened, for example for a transaction,
            ' stays open.
            Dim lastConnectionState As ConnectionState = dbSet.Connection.State
            If Not lastConnectionState.HasFlag(ConnectionState.Open) Then
                dbSet.Connection.Open()
            End If
            Try
                Dim numAffectedRecords As Integer = dbCmd.ExecuteNonQuery()
                ' True if at least one row was updated. False if the key no longer matches any
                ' record.
                Return numAffectedRecords > 0
            Finally
                If Not lastConnectionState.HasFlag(ConnectionState.Open) Then
                    dbSet.Connection.Close()
                End If
            End Try


        End Using
    End Function

End Module
