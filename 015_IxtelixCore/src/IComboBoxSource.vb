Imports System.Xml.Serialization

''' <summary>
''' Soll verwendet werden, um DBEL-Objekte parsabel zu machen (z.B. dem Ersatz eines DB-Field-Values)
''' </summary>
Public Interface IComboBoxSource

    ''' <summary>
    ''' Hole das ValueMember als <see cref="Object"/>
    ''' </summary>
    <XmlIgnore>
    ReadOnly Property CboValueMember As Object


    ''' <summary>
    ''' Hole das DisplayMember als String
    ''' </summary>

    <XmlIgnore>
    ReadOnly Property CboDisplayMember As String


End Interface
