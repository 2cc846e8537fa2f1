Imports System.Runtime.CompilerServices

''' <summary>
''' Liest die erweiterte Eigenschaft "Source" aus dem Tabellen-Schema. Sie enthält die Namen der
''' Datenbank-Tabellen bzw. -Spalten, durch ";" getrennt (z.B. "tblA;tblB"), einen je Quelle.
''' </summary>
Public Module PropertyCollectionExtensions

    Private Const SourceKey As String = "Source"

    ''' <summary>
    ''' Liefert alle Quell-Namen; ein leeres Array, wenn keine "Source" angegeben ist.
    ''' </summary>
    <Extension>
    Public Function GetSourceItems(properties As PropertyCollection) As String()
        If properties Is Nothing OrElse Not properties.Contains(SourceKey) OrElse properties(SourceKey) Is Nothing Then Return New String() {}
        Return properties(SourceKey).ToString().Split(";"c).Select(Function(s) s.Trim()).ToArray()
    End Function

    <Extension>
    Public Function GetSourceItems(table As DataTable) As String()
        Return table.ExtendedProperties.GetSourceItems()
    End Function

    ''' <summary>
    ''' Liefert den Quell-Namen mit dem Index <paramref name="idx"/>; "" wenn es ihn nicht gibt.
    ''' </summary>
    <Extension>
    Public Function GetSource(properties As PropertyCollection, idx As Integer) As String
        Dim items = properties.GetSourceItems()
        If idx < 0 OrElse idx >= items.Length Then Return ""
        Return items(idx)
    End Function

    <Extension>
    Public Function GetSource(column As DataColumn, idx As Integer) As String
        Return column.ExtendedProperties.GetSource(idx)
    End Function

    ''' <summary>
    ''' Prüft, ob <paramref name="name"/> einer der Quell-Namen der Spalte ist (ohne Groß-/Kleinschreibung).
    ''' </summary>
    <Extension>
    Public Function ExistsSource(column As DataColumn, name As String) As Boolean
        Return column.ExtendedProperties.GetSourceItems().Contains(name, StringComparer.InvariantCultureIgnoreCase)
    End Function

End Module
