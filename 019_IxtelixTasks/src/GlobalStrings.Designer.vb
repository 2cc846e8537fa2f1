Option Strict On
Option Explicit On

Imports System


'''<summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Public Class GlobalStrings
    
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
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ixtelix.Tasks.GlobalStrings", GetType(GlobalStrings).Assembly)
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
    '''  Sucht nach einer lokalisierten Zeichenfolge, die Cancel ähnelt.
    '''</summary>
    Public Shared ReadOnly Property BtnCancel() As String
        Get
            Return ResourceManager.GetString("BtnCancel", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht nach einer lokalisierten Zeichenfolge, die No logger instance was assigned to class ähnelt.
    '''</summary>
    Public Shared ReadOnly Property ExErrMsgNoLoggerInstance() As String
        Get
            Return ResourceManager.GetString("ExErrMsgNoLoggerInstance", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht nach einer lokalisierten Zeichenfolge, die Record {0} of {1} processed ähnelt.
    '''</summary>
    Public Shared ReadOnly Property RecordXofYprocessed() As String
        Get
            Return ResourceManager.GetString("RecordXofYprocessed", resourceCulture)
        End Get
    End Property
End Class
