' Converts between the Mirus connection settings (ConnectionSetter) and the neutral NConnection,
' and adds two item converters that map number ranges and periods to their neutral types.
' Normalize copies the URL, credentials and number range, then copies client and fiscal-year
' fields only when the matching selections exist. Denormalize rebuilds a ConnectionSetter and,
' unless it is limited to the base part, looks up the stored client and year again.
Imports Ixtelix.Windows.Tools
Imports Ixtelix.ThirdParty.PreInterface
Public Class MirusConnectionNormalizer
    Inherits PreInterface.ConnectionNormalizer(Of ConnectionSetter)

    Private ReadOnly _baseOnly As Boolean

    Public Sub New(ByVal connectionHolder As ConnectionSetter)
        MyBase.New(connectionHolder)
    End Sub

    ''' <summary>
    ''' _baseOnly is set only by this constructor; with the other constructor it keeps its default
    ''' of False.
    ''' </summary>
    Public Sub New(ByVal nConnection As NConnection, baseOnly As Boolean)
        MyBase.New(nConnection)
        _baseOnly = baseOnly
    End Sub

    Protected Overrides Function Normalize() As NConnection
        Dim connection = New NConnection
        With connection
            .ConnectionUri = _connHolder.RequestAPI.Url
            .Username = _connHolder.RequestAPI.Username
            .Password = _connHolder.RequestAPI.Password
            .NrKreis = _connHolder.NrKreis
            If _connHolder.CurrMandant IsNot Nothing Then
                .FibuClientNr = _connHolder.CurrMandant.mandantnr
                .ConnectionDescription = _connHolder.CurrMandant.name
                ' Year fields need a client as well as a year; without a client, none of the
                ' client or year fields are set.
                If _connHolder.CurrGjahr IsNot Nothing Then
                    .FibuGjahr = _connHolder.CurrGjahr.startjahr
                    .GjahrFrom = _connHolder.CurrGjahr.GetFromDate
                    .GjahrTo = ConnHolder.CurrGjahr.GetToDate
                End If
            End If
        End With
        Return connection
    End Function

    Protected Overrides Function Denormalize() As ConnectionSetter
        Dim connector = New ConnectionSetter
        With connector
            .RequestAPI.Url = _NConnection.ConnectionUri
            .RequestAPI.SetCredentials(_NConnection.Username, _NConnection.Password)
            ' Client, year and NrKreis are restored only when baseOnly is off, a nonzero client
            ' number is stored and the new setter's client list has entries; otherwise only the
            ' URL and credentials carry over.
            If Not _baseOnly AndAlso _NConnection.FibuClientNr <> 0 AndAlso .Mandanten IsNot Nothing AndAlso .Mandanten.Any() Then
                .CurrMandant = connector.Mandanten.
                    FirstOrDefault(Function(mand) mand.mandantnr = _NConnection.FibuClientNr)
                If .CurrMandant Is Nothing Then
                    ' An unknown client number falls back to the first client. Mandanten is not
                    ' empty here.
                    .CurrMandant = connector.Mandanten.First()
                End If
                Dim fibuGjahre = connector.CurrMandant.SetGjahrList(.RequestAPI)
                ' CurrGjahr stays Nothing when no year's startjahr matches FibuGjahr.
                .CurrGjahr = fibuGjahre.
                   FirstOrDefault(Function(gjahr) gjahr.startjahr = _NConnection.FibuGjahr)
                .NrKreis = _NConnection.NrKreis
            End If
        End With
        Return connector
    End Function

End Class
Public Class NrKreisNormalizer : Inherits GenericConverter(Of NrKreis, NNrRange)
    Protected Overrides Function ConvertOriginItemToTarget(originItem As NrKreis) As NNrRange
        Return New NNrRange With {.Oid = New Guid(originItem.oid), .Name = originItem.bez}
    End Function
End Class
Public Class PeriodeNormalizer : Inherits GenericConverter(Of Periode, NPeriod)

    Protected Overrides Function ConvertOriginItemToTarget(originItem As Periode) As NPeriod
        ' Both oid and oidjahr are converted to Guid values, and abschluss is mapped to Status.
        Return New NPeriod With {.Oid = New Guid(originItem.oid), .OidJahr = New Guid(originItem.oidjahr),
            .Jahr = originItem.jahr, .Monat = originItem.monat, .Bezeichnung = originItem.bez, .Pos = originItem.pos,
            .Status = originItem.abschluss}
    End Function

End Class
