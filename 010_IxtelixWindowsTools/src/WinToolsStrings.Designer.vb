Option Strict On
Option Explicit On

'''<summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
<Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
Friend Module WinToolsStrings

    Private resourceMan As Global.System.Resources.ResourceManager

    Private resourceCulture As Global.System.Globalization.CultureInfo

    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                resourceMan = New Global.System.Resources.ResourceManager("Ixtelix.Windows.Tools.WinToolsStrings", GetType(WinToolsStrings).Assembly)
            End If
            Return resourceMan
        End Get
    End Property

    Friend Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = Value
        End Set
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Die Datenbank-Definitionsdatei "{0}" wurde nicht gefunden. ähnelt.
    '''</summary>
    Friend ReadOnly Property MsgDbdfFileNotFound() As String
        Get
            Return ResourceManager.GetString("MsgDbdfFileNotFound", resourceCulture)
        End Get
    End Property
End Module
