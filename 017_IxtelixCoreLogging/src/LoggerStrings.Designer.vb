Option Strict On
Option Explicit On

Imports System

'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Public Class LoggerStrings
    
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
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ixtelix.Core.Logging.LoggerStrings", GetType(LoggerStrings).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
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
    '''  Sucht eine lokalisierte Zeichenfolge, die Close ähnelt.
    '''</summary>
    Public Shared ReadOnly Property BtnCloseText() As String
        Get
            Return ResourceManager.GetString("BtnCloseText", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Print ähnelt.
    '''</summary>
    Public Shared ReadOnly Property BtnPrintText() As String
        Get
            Return ResourceManager.GetString("BtnPrintText", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die Count ähnelt.
    '''</summary>
    Public Shared ReadOnly Property Count() As String
        Get
            Return ResourceManager.GetString("Count", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die DEBUG ähnelt.
    '''</summary>
    Public Shared ReadOnly Property LogLevelNameDebug() As String
        Get
            Return ResourceManager.GetString("LogLevelNameDebug", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die ERROR ähnelt.
    '''</summary>
    Public Shared ReadOnly Property LogLevelNameError() As String
        Get
            Return ResourceManager.GetString("LogLevelNameError", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die FATAL ähnelt.
    '''</summary>
    Public Shared ReadOnly Property LogLevelNameFatal() As String
        Get
            Return ResourceManager.GetString("LogLevelNameFatal", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die INFO ähnelt.
    '''</summary>
    Public Shared ReadOnly Property LogLevelNameInfo() As String
        Get
            Return ResourceManager.GetString("LogLevelNameInfo", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die TRACE ähnelt.
    '''</summary>
    Public Shared ReadOnly Property LogLevelNameTrace() As String
        Get
            Return ResourceManager.GetString("LogLevelNameTrace", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die UNKN. ähnelt.
    '''</summary>
    Public Shared ReadOnly Property LogLevelNameUnknown() As String
        Get
            Return ResourceManager.GetString("LogLevelNameUnknown", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die WARNING ähnelt.
    '''</summary>
    Public Shared ReadOnly Property LogLevelNameWarning() As String
        Get
            Return ResourceManager.GetString("LogLevelNameWarning", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die No entries in current cache available ähnelt.
    '''</summary>
    Public Shared ReadOnly Property MsgTxtNoEntriesInCache() As String
        Get
            Return ResourceManager.GetString("MsgTxtNoEntriesInCache", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Zeichenfolge, die No summary provided ähnelt.
    '''</summary>
    Public Shared ReadOnly Property MsgTxtNoSummary() As String
        Get
            Return ResourceManager.GetString("MsgTxtNoSummary", resourceCulture)
        End Get
    End Property
End Class
