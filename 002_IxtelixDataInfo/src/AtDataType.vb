' Enumerates column data types with the names XmlSerializer writes for them, such as Integer for
' Int and GUID for Guid; the Db-prefixed members reuse the same numbers, so each compares equal to
' its partner.
Imports System.Xml.Serialization

<XmlType("AtDataType")>
Public Enum AtDataType
    <XmlEnum()>
    None = 0

    <XmlEnum()>
    VarChar

    <XmlEnum("Integer")>
    Int

    <XmlEnum()>
    [Single]

    <XmlEnum()>
    DateTime

    <XmlEnum()>
    SmallDateTime

    <XmlEnum()>
    Image

    <XmlEnum("GUID")>
    Guid

    <XmlEnum("Boolean")>
    [Boolean]

    <XmlEnum()>
    [Double]

    <XmlEnum()>
    [Decimal]

    <XmlEnum()>
    AutoNumber = 99

    ''' <summary>
    ''' The names the dump code (003, 005) uses for the members above, and sql_variant.
    ''' </summary>
    Undefined = None
    DbString = VarChar
    DbInt32 = Int
    DbSingle = [Single]
    DbDateTime = DateTime
    DbDateOnly = SmallDateTime
    DbBinary = Image
    DbUUId = Guid
    DbBoolean = [Boolean]
    DbDouble = [Double]
    DbDecimal = [Decimal]
    IndexNo = AutoNumber
    ''' <summary>
    ''' Variant alone gets a fresh value, 12, unused by the other members.
    ''' </summary>
    [Variant] = 12
End Enum
