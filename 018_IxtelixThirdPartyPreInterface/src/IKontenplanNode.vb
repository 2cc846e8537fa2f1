' Extends the base tree node with one chart-of-accounts entry: its position, label, kind,
' assignment, linked account data and list of counter definitions.
Imports System.Collections.Generic

Public Interface IKontenplanNode
    Inherits INode

    Property Position As Single

    Property Bezeichnung As String
    Property Artung As NPlanArt
    Property Zuweisung As Integer
    ''' <summary>
    ''' Bei Konten.
    ''' </summary>
    Property KontoOid As Guid
    Property KontoNr As String
    Property KontoBezeichnung As String

    ''' <summary>
    ''' Liste der Zähler
    ''' </summary>
    Property ZaehlerDefinition As IEnumerable(Of NCounterDefinition)
End Interface
