''' <summary>
'''   A strongly-typed resource class, for looking up localized strings, etc.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Public Class RptSrvApiStrings

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ixtelix.ReportServer.Api.RptSrvApiStrings", GetType(RptSrvApiStrings).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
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
    '''  Looks up a localized string similar to Das Verzeichnis existiert nicht..
    '''</summary>
    Public Shared ReadOnly Property ErrDirectoryNotFound() As String
        Get
            Return ResourceManager.GetString("ErrDirectoryNotFound", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Es ist kein Anfang definiert!.
    '''</summary>
    Public Shared ReadOnly Property ErrFileNameStartsWithNotSet() As String
        Get
            Return ResourceManager.GetString("ErrFileNameStartsWithNotSet", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to überflüssig.
    '''</summary>
    Public Shared ReadOnly Property ErrorBtnNrMustBeHigher1() As String
        Get
            Return ResourceManager.GetString("ErrorBtnNrMustBeHigher1", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to You can insert the value manually like: var(xxx,2) for numbers and var(&quot;xxx&quot;,2) for texts or go back to defaults and configure the parameter correctly.
    '''</summary>
    Public Shared ReadOnly Property ErrorCannotConvertDefaultValue() As String
        Get
            Return ResourceManager.GetString("ErrorCannotConvertDefaultValue", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The value &quot;{0}&quot; is not valid! You must enter a value of type {1}. Example: UTC or xxx..
    '''</summary>
    Public Shared ReadOnly Property ErrorCannotConvertReturnValue() As String
        Get
            Return ResourceManager.GetString("ErrorCannotConvertReturnValue", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Datei nicht gefunden..
    '''</summary>
    Public Shared ReadOnly Property ErrorFileNotFound() As String
        Get
            Return ResourceManager.GetString("ErrorFileNotFound", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Potentialerror.
    '''</summary>
    Public Shared ReadOnly Property ErrorInvalidValue() As String
        Get
            Return ResourceManager.GetString("ErrorInvalidValue", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to You must enter a name.
    '''</summary>
    Public Shared ReadOnly Property ErrorMustEnterName() As String
        Get
            Return ResourceManager.GetString("ErrorMustEnterName", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to You must enter a report name.
    '''</summary>
    Public Shared ReadOnly Property ErrorMustEnterReportName() As String
        Get
            Return ResourceManager.GetString("ErrorMustEnterReportName", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Wert eingeben..
    '''</summary>
    Public Shared ReadOnly Property ErrorMustEnterValue() As String
        Get
            Return ResourceManager.GetString("ErrorMustEnterValue", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Name eingeben..
    '''</summary>
    Public Shared ReadOnly Property ErrorMustEnterVariableName() As String
        Get
            Return ResourceManager.GetString("ErrorMustEnterVariableName", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Kein Operator ausgewählt..
    '''</summary>
    Public Shared ReadOnly Property ErrorMustSelectOperator() As String
        Get
            Return ResourceManager.GetString("ErrorMustSelectOperator", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Keine Tabelle ausgewählt..
    '''</summary>
    Public Shared ReadOnly Property ErrorMustSelectTable() As String
        Get
            Return ResourceManager.GetString("ErrorMustSelectTable", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Du musst auswählen welcher Wert entfernt werden soll!.
    '''</summary>
    Public Shared ReadOnly Property ErrorMustSelectTableField() As String
        Get
            Return ResourceManager.GetString("ErrorMustSelectTableField", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Du musst auswählen was angezeigt werden soll!.
    '''</summary>
    Public Shared ReadOnly Property ErrorMustSelectTableFieldForDisplay() As String
        Get
            Return ResourceManager.GetString("ErrorMustSelectTableFieldForDisplay", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Du musst auswählen was zurückgegeben werden soll!.
    '''</summary>
    Public Shared ReadOnly Property ErrorMustSelectTableFieldForRetValue() As String
        Get
            Return ResourceManager.GetString("ErrorMustSelectTableFieldForRetValue", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Diese Prüfung findet wegen feherenden Angaben nicht statt!.
    '''</summary>
    Public Shared ReadOnly Property ErrorNoEntriesFotCbo() As String
        Get
            Return ResourceManager.GetString("ErrorNoEntriesFotCbo", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Keine Tabelleninformation vorhanden, auswahl nicht möglich!.
    '''</summary>
    Public Shared ReadOnly Property ErrorNoTableInfosExists() As String
        Get
            Return ResourceManager.GetString("ErrorNoTableInfosExists", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Der SQL Test verlief nicht erfolgreich..
    '''</summary>
    Public Shared ReadOnly Property ErrorSQLTestFailed() As String
        Get
            Return ResourceManager.GetString("ErrorSQLTestFailed", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Report-Pfad wurde nicht gesetzt..
    '''</summary>
    Public Shared ReadOnly Property ErrReportPathNotSet() As String
        Get
            Return ResourceManager.GetString("ErrReportPathNotSet", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Suchpfad wurde für Verzeichniss nicht gesetzt..
    '''</summary>
    Public Shared ReadOnly Property ErrSearchDirectoryNotSet() As String
        Get
            Return ResourceManager.GetString("ErrSearchDirectoryNotSet", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Import.
    '''</summary>
    Public Shared ReadOnly Property MsgTitleImport() As String
        Get
            Return ResourceManager.GetString("MsgTitleImport", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Wollen Sie die Datei {0} auch im Dokument ersetzen?.
    '''</summary>
    Public Shared ReadOnly Property MsgTxtImport() As String
        Get
            Return ResourceManager.GetString("MsgTxtImport", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Die Datei wurde nicht korrekt eingelesen..
    '''</summary>
    Public Shared ReadOnly Property MsgTxtNotCorrectlyImportFile() As String
        Get
            Return ResourceManager.GetString("MsgTxtNotCorrectlyImportFile", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Zu Favoriten hinzufügen.
    '''</summary>
    Public Shared ReadOnly Property FavoriteAdd() As String
        Get
            Return ResourceManager.GetString("FavoriteAdd", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Fügt den Bericht zu den Favoriten hinzu.
    '''</summary>
    Public Shared ReadOnly Property FavoriteAddToolTip() As String
        Get
            Return ResourceManager.GetString("FavoriteAddToolTip", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Aus Favoriten entfernen.
    '''</summary>
    Public Shared ReadOnly Property FavoriteRemove() As String
        Get
            Return ResourceManager.GetString("FavoriteRemove", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Entfernt den Bericht aus den Favoriten.
    '''</summary>
    Public Shared ReadOnly Property FavoriteRemoveToolTip() As String
        Get
            Return ResourceManager.GetString("FavoriteRemoveToolTip", resourceCulture)
        End Get
    End Property
End Class
