' Keeps the shared table of database types, filled once by the module constructor, and answers
' lookups against it: per partner and product for combo lists, and by id or markup for the markup
' and connection type. Lookups that find no row return the default DatabaseInfo's member, i.e.
' Nothing or the enum's zero value, rather than throwing.
Option Explicit On
Option Strict On
Imports Ixtelix.Data
Module GlobalListHelper
#Region "DB Settings"
    Private dbInfoList As New List(Of DatabaseInfo)
    ''' <summary>
    ''' Credentials filled in automatically when a profile switches to SqlAnywhere.
    ''' </summary>
    Friend Const DEFAULTANYDBUSER As String = "DBA"
    Friend Const DEFAULTANYDBPASSWORD As String = "SQL"
    ''' <summary>
    ''' Runs once before the module is first used, so the table is complete before any lookup.
    ''' </summary>
    Sub New()
        With dbInfoList
            .Add(New DatabaseInfo(id:=DatabaseType.SqlAnywhere, name:="SQL Anywhere", markup:="AF", productPartner:=ProductPartner.Mirus, ConnectionType.SqlOdbc, {Products.Anbu, Products.Kore, Products.DBInterface}))
            .Add(New DatabaseInfo(id:=DatabaseType.MSSqlServer2000, name:="MS SQL Server 2000", markup:="BF", productPartner:=ProductPartner.Ixtelix, ConnectionType.SqlNative, {Products.None}))
            .Add(New DatabaseInfo(id:=DatabaseType.Msde, name:="MSDE", markup:="RF", productPartner:=ProductPartner.Ixtelix, ConnectionType.SqlNative, {Products.None}))
            .Add(New DatabaseInfo(id:=DatabaseType.MSSqlServer2005, name:="MS SQL Server 2005 / Express", markup:="CF", productPartner:=ProductPartner.Ixtelix, ConnectionType.SqlNative, {Products.None}))
            .Add(New DatabaseInfo(id:=DatabaseType.MSSQLCompact, name:="MS SQL Compact", markup:="GF", productPartner:=ProductPartner.Ixtelix, ConnectionType.SqlNative, {Products.None}))
            ' Partner flags are OR-ed so one row serves several partners, and HasFlag in the
            ' filter matches any of them.
            .Add(New DatabaseInfo(id:=DatabaseType.MSSqlServer2008, name:="MS SQL Server 2008 / Express", markup:="DF", productPartner:=ProductPartner.Sage Or ProductPartner.Topal Or ProductPartner.Mirus, ConnectionType.SqlNative, {Products.Anbu, Products.Kore, Products.DBInterface}))
            .Add(New DatabaseInfo(id:=DatabaseType.MSSqlServer2008R2, name:="MS SQL Server 2008 R2 / Express", markup:="EF", productPartner:=ProductPartner.Sage Or ProductPartner.Topal Or ProductPartner.Mirus, ConnectionType.SqlNative, {Products.Anbu, Products.Kore, Products.DBInterface}))
            .Add(New DatabaseInfo(id:=DatabaseType.MSSqlServer2012, name:="MS SQL Server 2012 / Express", markup:="FF", productPartner:=ProductPartner.Sage Or ProductPartner.Topal Or ProductPartner.Mirus, ConnectionType.SqlNative, {Products.Anbu, Products.Kore, Products.DBInterface}))
            .Add(New DatabaseInfo(id:=DatabaseType.MSSqlServer2014, name:="MS SQL Server 2014 / Express", markup:="HF", productPartner:=ProductPartner.Sage Or ProductPartner.Topal Or ProductPartner.Mirus, ConnectionType.SqlNative, {Products.Anbu, Products.Kore, Products.DBInterface}))
            .Add(New DatabaseInfo(id:=DatabaseType.MSSqlServer2016, name:="MS SQL Server 2016 / Express", markup:="IF", productPartner:=ProductPartner.Sage Or ProductPartner.Topal Or ProductPartner.Mirus, ConnectionType.SqlNative, {Products.Anbu, Products.Kore, Products.DBInterface}))
            .Add(New DatabaseInfo(id:=DatabaseType.MSSqlServer2017, name:="MS SQL Server 2017 / Express", markup:="JF", productPartner:=ProductPartner.Sage Or ProductPartner.Topal Or ProductPartner.Mirus, ConnectionType.SqlNative, {Products.Anbu, Products.Kore, Products.DBInterface}))
            .Add(New DatabaseInfo(id:=DatabaseType.MSSqlServer2019, name:="MS SQL Server 2019 / Express", markup:="KF", productPartner:=ProductPartner.Sage Or ProductPartner.Topal Or ProductPartner.Mirus, ConnectionType.SqlNative, {Products.Anbu, Products.Kore, Products.DBInterface}))
            .Add(New DatabaseInfo(id:=DatabaseType.Topal, name:="Topal", markup:="TP", productPartner:=ProductPartner.Topal, ConnectionType.SqlOdbc, {Products.DBInterface}))
            .Add(New DatabaseInfo(id:=DatabaseType.Mirus, name:="Mirus REST API", markup:="MI", productPartner:=ProductPartner.Mirus, ConnectionType.SqlOdbc, {Products.None}))
            .Add(New DatabaseInfo(id:=DatabaseType.Oracle73, name:="Oracle 7.3", markup:="OF", productPartner:=ProductPartner.Sage, ConnectionType.SqlOdbc, {Products.DBInterface}))
            .Add(New DatabaseInfo(id:=DatabaseType.Oracle81, name:="Oracle 8.1", markup:="TF", productPartner:=ProductPartner.Sage, ConnectionType.SqlOdbc, {Products.DBInterface}))
        End With
    End Sub
    Friend Function GetDBListPerPartnerAndProduct(productPartner As ProductPartner, product As Products) As List(Of DatabaseInfo)
        ' A row is kept when its partner mask contains the requested partner, it is not marked
        ' Products.None and it lists the product. Example: with the partner flag of the two Oracle
        ' rows and DBInterface, the seven rows from 2008 to 2019 plus both Oracle rows are
        ' returned (nine); the five Products.None rows never appear.
        Return New List(Of DatabaseInfo)(dbInfoList.Where(Function(itm) itm.ProductPartner.HasFlag(productPartner) AndAlso Not HasProduct(itm.Products, Products.None) AndAlso HasProduct(itm.Products, product)))
    End Function
    Friend Function HasProduct(products() As Products, product As Products) As Boolean
        If (products Is Nothing) Then Throw New ArgumentNullException(NameOf(products))
        For Each p In products
            ' Linear scan that stops at the first match.
            If p = product Then Return True
        Next
        Return False
    End Function
    Friend Function GetMarkup(dbType As Object) As String
        ' Converts a boxed enum or integer to DatabaseType before looking it up.
        Return GetMarkup(CType(dbType, DatabaseType))
    End Function
    Friend Function GetMarkup(dbType As DatabaseType) As String
        ' An id without a row yields the default structure, whose Markup is Nothing.
        Return dbInfoList.Where(Function(itm) itm.Id = dbType).FirstOrDefault.Markup
    End Function
    Friend Function GetDbType(markup As String) As DatabaseType
        ' The match ignores case but includes the colon, so "af:" finds SqlAnywhere while "AF"
        ' finds nothing and gives the enum's zero value.
        Return dbInfoList.Where(Function(itm) String.Equals(itm.Markup, markup, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault.Id
    End Function
    Friend Function GetConnectionType(dbType As DatabaseType) As ConnectionType
        ' An unknown id gives the zero value of ConnectionType.
        Return dbInfoList.Where(Function(itm) itm.Id = dbType).FirstOrDefault.ConnectionType
    End Function
#End Region
End Module
