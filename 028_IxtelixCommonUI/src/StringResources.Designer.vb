Option Strict On
Option Explicit On

'''<summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Public Class StringResources

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Sub New()
        MyBase.New()
    End Sub

    '''<summary>
    '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ixtelix.Common.UI.StringResources", GetType(StringResources).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
    '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Client kann nicht gelöscht werden wird, da noch LE angelegt sind. ähnelt.
    '''</summary>
    Public Shared ReadOnly Property ErrClientNotDeleted() As String
        Get
            Return ResourceManager.GetString("ErrClientNotDeleted", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Ein Geschäftsjahr muß ausgewählt werden ähnelt.
    '''</summary>
    Public Shared ReadOnly Property msgBusinessYearRequired() As String
        Get
            Return ResourceManager.GetString("msgBusinessYearRequired", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Soll {0} {1} berliergend löschen? ähnelt.
    '''</summary>
    Public Shared ReadOnly Property msgDeleteObj() As String
        Get
            Return ResourceManager.GetString("msgDeleteObj", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Geschäftsjahr ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtBusinessYear() As String
        Get
            Return ResourceManager.GetString("txtBusinessYear", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die End-Datum: ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtBYEnd() As String
        Get
            Return ResourceManager.GetString("txtBYEnd", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Jahr: ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtBYNumber() As String
        Get
            Return ResourceManager.GetString("txtBYNumber", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Start-Datum: ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtBYStart() As String
        Get
            Return ResourceManager.GetString("txtBYStart", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Abbrechen ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtCancel() As String
        Get
            Return ResourceManager.GetString("txtCancel", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die ändern ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtChange() As String
        Get
            Return ResourceManager.GetString("txtChange", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Client ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtClient() As String
        Get
            Return ResourceManager.GetString("txtClient", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Client ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtClientName() As String
        Get
            Return ResourceManager.GetString("txtClientName", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die schließen ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtClose() As String
        Get
            Return ResourceManager.GetString("txtClose", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die löschen ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtDelete() As String
        Get
            Return ResourceManager.GetString("txtDelete", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die bearbeiten ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtEdit() As String
        Get
            Return ResourceManager.GetString("txtEdit", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Zusatz: ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtExtraText() As String
        Get
            Return ResourceManager.GetString("txtExtraText", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die neue erstellen ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtNew() As String
        Get
            Return ResourceManager.GetString("txtNew", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die NR. ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtNr() As String
        Get
            Return ResourceManager.GetString("txtNr", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die ok ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtOk() As String
        Get
            Return ResourceManager.GetString("txtOk", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Jahr-Ende: ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtYearEnd() As String
        Get
            Return ResourceManager.GetString("txtYearEnd", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Jahr-Start: ähnelt.
    '''</summary>
    Public Shared ReadOnly Property txtYearStart() As String
        Get
            Return ResourceManager.GetString("txtYearStart", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Geschäftsjahr ändern ähnelt.
    '''</summary>
    Public Shared ReadOnly Property WinTitleChangeBY() As String
        Get
            Return ResourceManager.GetString("WinTitleChangeBY", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Client ändern ähnelt.
    '''</summary>
    Public Shared ReadOnly Property WinTitleChangeClient() As String
        Get
            Return ResourceManager.GetString("WinTitleChangeClient", resourceCulture)
        End Get
    End Property
End Class
