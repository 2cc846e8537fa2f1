' Root object of the settings file, combining the schema version, the window positions and the
' DataGrid settings; WinStateSaver serializes it as a whole.
Imports Ixtelix.Core
Imports Ixtelix.Data

<Serializable()>
<Xml.Serialization.XmlType()>
Public Class WindowsSettings

    Private _windowPositions As WindowPositions
    Private _dataGridSettings As DataGridSettings
    Private _Version As Integer

    ''' <summary>
    ''' The element name is written as ShemaVersion; renaming it would make existing files load with
    ''' Version 0, so they would be discarded as old.
    ''' </summary>
    <Xml.Serialization.XmlElement("ShemaVersion")>
    Public Property Version As Integer
        Get
            Return _Version
        End Get
        Set(ByVal value As Integer)
            _Version = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only but created on first access, so callers never get Nothing; XmlSerializer fills
    ''' this existing collection when reading.
    ''' </summary>
    <Xml.Serialization.XmlElement(GetType(WindowPositions))>
    Public ReadOnly Property WindowPositions As WindowPositions
        Get
            If _windowPositions Is Nothing Then
                _windowPositions = New WindowPositions
            End If
            Return _windowPositions
        End Get
    End Property

    <Xml.Serialization.XmlElement(GetType(DataGridSettings))>
    Public ReadOnly Property DataGridSettings As DataGridSettings
        Get
            If _dataGridSettings Is Nothing Then
                _dataGridSettings = New DataGridSettings
            End If
            Return _dataGridSettings
        End Get
    End Property

    ''' <summary>
    ''' Called by Save just before serializing, so both collections are written in sorted order.
    ''' </summary>
    Friend Sub SetDefaultSort()
        Me.WindowPositions.SetDefaultSort()
        Me.DataGridSettings.SetDefaultSort()
    End Sub

End Class
