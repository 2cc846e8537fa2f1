' Completes a dump header with values from the arguments or from the connected database, then
' renders it as one text line. Fields that already hold a value are kept.
Imports Ixtelix.Data.Info

Friend Class ReadDatabaseName
    Public Function ConvertDatabaseNameToMigrationFormat(dmpHeader As DumpHeader, args As Arguments) As String
        If dmpHeader Is Nothing Then
            ' A Nothing header is replaced by a new one; otherwise the caller's header is changed
            ' in place.
            dmpHeader = New DumpHeader()
        End If
        ' Zero or negative numbers count as unset.
        If dmpHeader.Flavour <= 0 Then
            dmpHeader.Flavour = args.Flavour
        End If
        If dmpHeader.CompanyNr <= 0 Then
            dmpHeader.CompanyNr = args.MndNbr
        End If
        If dmpHeader.BusinessYearNr <= 0 Then
            dmpHeader.BusinessYearNr = args.Buyr
        End If
        If String.IsNullOrWhiteSpace(dmpHeader.DBAppName) Then
            dmpHeader.DBAppName = Utils.GetTypeDB(args.DbType)
        End If
        If String.IsNullOrWhiteSpace(dmpHeader.DBAppVersion) Then
            ' The database is asked for its version only when the header has none.
            dmpHeader.DBAppVersion = ReadInformationSchema.GetVersionDatabase()
        End If
        If String.IsNullOrWhiteSpace(dmpHeader.DBName) Then
            dmpHeader.DBName = args.DbName
        End If
        If String.IsNullOrWhiteSpace(dmpHeader.SqlServer) Then
            dmpHeader.SqlServer = args.Server
        End If
        Return dmpHeader.ToTextLine()
    End Function

End Class
