Imports System.Xml.Serialization

''' <summary>
''' Ändert auch den Namen
''' </summary>
<XmlType("DependencyUpdateAction")>
Public Enum DependencyUpdateAction

    ''' <summary>
    ''' Löschen verweigern
    ''' </summary>
    <ComponentModel.Description("Nicht löschen (Standard)")>
    CanNotDelete = 0


    ''' <summary>
    ''' Zeile behalten, FK auf Standardwert oder NULL setzen
    ''' </summary>
    <ComponentModel.Description("Zeilen behalten, Fremdschlüssel wird auf Standardwert oder NULL gesetzt")>
    Keep = 1

    ''' <summary>
    ''' Alles belassen (inklusive Fremdschlüsselwerte)
    ''' </summary>
    <ComponentModel.Description("Alles behalten, Zeilen und Fremdschlüsselwerte werden beibehalten")>
    KeepAll = 2

    ''' <summary>
    ''' Fremdsatz löschen
    ''' </summary>
    <ComponentModel.Description("Zeilen löschen")>
    Delete = 3

    ''' <summary>
    ''' Löschhinweis anzeigen, in der Regel löschen
    ''' </summary>
    <ComponentModel.Description("Zeilem löschen mit Warnungen")>
    DeleteWithWarnings = 4


End Enum
