''' <summary>
''' Basis der aus der Datenbank gelesenen Schema-Objekte. Jedes Objekt kennt den Datenbank-Typ,
''' aus dem es gelesen wurde.
''' </summary>
Public MustInherit Class BaseDBObject

    Private ReadOnly _DBAppType As DBAppType

    Protected Sub New(ByVal dbAppType As DBAppType)
        _DBAppType = dbAppType
    End Sub

    ''' <summary>
    ''' ReadOnly, so SaveForeignKeys does not write it and LoadForeignKeys sets it through the
    ''' constructor.
    ''' </summary>
    Public ReadOnly Property DBAppType As DBAppType
        Get
            Return _DBAppType
        End Get
    End Property

End Class
