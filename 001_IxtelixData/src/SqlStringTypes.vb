Imports System.Xml.Serialization

''' <summary>
''' Sql-Statement Types for Fill, Store and Delete, GetMaxId and Customized or OnTheFly Generating statments
''' </summary>
<XmlType()>
Public Enum SqlStringTypes
    ''' <summary>
    ''' XmlEnum pins the serialized text. Renaming a member keeps existing XML readable, but
    ''' changing a string breaks it.
    ''' </summary>
    <XmlEnum("Fill")> Fill
    <XmlEnum("Store")> Store
    <XmlEnum("Delete")> Delete
    <XmlEnum("GetMaxId")> GetMaxId
    <XmlEnum("Customized")> Customized
    ''' <summary>
    ''' Statements an application reads under its own key (e.g. Table_Insert, Table_SelectAll);
    ''' they get no arguments formatted in.
    ''' </summary>
    <XmlEnum("Insert")> Insert
    <XmlEnum("SelectAll")> SelectAll
End Enum
