Imports System.Xml.Serialization

<XmlType("AtDataType")>
Public Enum AtDataType
    <XmlEnum()>
    None = 0

    <XmlEnum()>
    VarChar

    ''' <summary>
    ''' Serialized as "Integer" in XML, not "Int"; renaming this member keeps the XML name.
    ''' </summary>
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
End Enum
