' Enumerates the database back ends the code can target, each member carrying a Description
' attribute with its display text. The numeric values are explicit and not in declaration order,
' so a member is identified by its number, not its position.
Imports System.ComponentModel

Public Enum DatabaseType

    <Description("<Bitte einen DB-Typ wählen>")>
    Unknown = 0
    <Description("SQL Anywhere")>
    SqlAnywhere = 1
    <Description("MS SQL Server 2000")>
    MSSqlServer2000 = 10
    <Description("MS SQL Server 2005 / Express")>
    MSSqlServer2005 = 11
    <Description("MS SQL Server 2008 / Express")>
    MSSqlServer2008 = 12
    <Description("Oracle 7.3")>
    Oracle73 = 4
    <Description("MSDE")>
    Msde = 7
    <Description("Oracle 8.1")>
    Oracle81 = 9
    <Description("MS SQL Server 2008 R2 / Express")>
    MSSqlServer2008R2 = 13
    <Description("MS SQL Server 2012 / Express")>
    MSSqlServer2012 = 14
    <Description("Topal")>
    Topal = 15
    <Description("MS SQL Compact")>
    MSSQLCompact = 16
    <Description("MS SQL Server 2014 / Express")>
    MSSqlServer2014 = 17
    <Description("MS SQL Server 2016 / Express")>
    MSSqlServer2016 = 18
    <Description("Mirus REST API")>
    Mirus = 19
    <Description("MS SQL Server 2017 / Express")>
    MSSqlServer2017 = 20
    <Description("MS SQL Server 2019 / Express")>
    MSSqlServer2019 = 21

End Enum
