
'''<summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Public Class UiStrings
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub
    
    '''<summary>
    '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ixtelix.Windows.Controls.UiStrings", GetType(UiStrings).Assembly)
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
    
    Public Shared ReadOnly Property BtnCancel() As String
        Get
            Return ResourceManager.GetString("BtnCancel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BtnDeleteFilter() As String
        Get
            Return ResourceManager.GetString("BtnDeleteFilter", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BtnLoadFilter() As String
        Get
            Return ResourceManager.GetString("BtnLoadFilter", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BtnSaveFilter() As String
        Get
            Return ResourceManager.GetString("BtnSaveFilter", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChkIsDefault() As String
        Get
            Return ResourceManager.GetString("ChkIsDefault", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property MsgAddAtLeastOneFilterParm() As String
        Get
            Return ResourceManager.GetString("MsgAddAtLeastOneFilterParm", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property MsgDeleteFilter() As String
        Get
            Return ResourceManager.GetString("MsgDeleteFilter", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property MsgNameForNewFilterMissing() As String
        Get
            Return ResourceManager.GetString("MsgNameForNewFilterMissing", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property MsgPleaseSelectValidPathForExcelFile() As String
        Get
            Return ResourceManager.GetString("MsgPleaseSelectValidPathForExcelFile", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property RBtnAllUsers() As String
        Get
            Return ResourceManager.GetString("RBtnAllUsers", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property RBtnCurrentUser() As String
        Get
            Return ResourceManager.GetString("RBtnCurrentUser", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property TitleDeleteFilter() As String
        Get
            Return ResourceManager.GetString("TitleDeleteFilter", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property TitleFilterCreationError() As String
        Get
            Return ResourceManager.GetString("TitleFilterCreationError", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property TitleInvalidPathExcelFile() As String
        Get
            Return ResourceManager.GetString("TitleInvalidPathExcelFile", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property TxtBlockFilter() As String
        Get
            Return ResourceManager.GetString("TxtBlockFilter", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property TxtBlockFilterName() As String
        Get
            Return ResourceManager.GetString("TxtBlockFilterName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property TxtBlockSearch() As String
        Get
            Return ResourceManager.GetString("TxtBlockSearch", resourceCulture)
        End Get
    End Property
End Class
