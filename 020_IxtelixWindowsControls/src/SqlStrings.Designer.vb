
'''<summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Friend Class SqlStrings
    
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
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ixtelix.Windows.Controls.SqlStrings", GetType(SqlStrings).Assembly)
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
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    Friend Shared ReadOnly Property AddBrowserFilter() As String
        Get
            Return ResourceManager.GetString("AddBrowserFilter", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property CreateDBBrowserFiltersTable() As String
        Get
            Return ResourceManager.GetString("CreateDBBrowserFiltersTable", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property DeleteBrowserFilter() As String
        Get
            Return ResourceManager.GetString("DeleteBrowserFilter", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ExistsTable() As String
        Get
            Return ResourceManager.GetString("ExistsTable", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetBrowserFilters() As String
        Get
            Return ResourceManager.GetString("GetBrowserFilters", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetColCount() As String
        Get
            Return ResourceManager.GetString("GetColCount", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property UpdateBrowserFilter() As String
        Get
            Return ResourceManager.GetString("UpdateBrowserFilter", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property UpdateDBBrowserFiltersTable() As String
        Get
            Return ResourceManager.GetString("UpdateDBBrowserFiltersTable", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property UpdateFilterValues() As String
        Get
            Return ResourceManager.GetString("UpdateFilterValues", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property UpdateNonDefaultFilters() As String
        Get
            Return ResourceManager.GetString("UpdateNonDefaultFilters", resourceCulture)
        End Get
    End Property
End Class
