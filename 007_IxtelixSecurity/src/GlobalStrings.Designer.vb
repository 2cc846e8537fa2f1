Option Strict On
Option Explicit On

Imports System

'''<summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Friend Class GlobalStrings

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
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ixtelix.Security.GlobalStrings", GetType(GlobalStrings).Assembly)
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

    Friend Shared ReadOnly Property LoginControl_CancelBtn() As String
        Get
            Return ResourceManager.GetString("LoginControl_CancelBtn", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_LoadingDataMsg() As String
        Get
            Return ResourceManager.GetString("LoginControl_LoadingDataMsg", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_LoginBtn() As String
        Get
            Return ResourceManager.GetString("LoginControl_LoginBtn", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_LoginFailedMsg() As String
        Get
            Return ResourceManager.GetString("LoginControl_LoginFailedMsg", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_LoginTitle() As String
        Get
            Return ResourceManager.GetString("LoginControl_LoginTitle", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_Name() As String
        Get
            Return ResourceManager.GetString("LoginControl_Name", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_NameNotSetMsg() As String
        Get
            Return ResourceManager.GetString("LoginControl_NameNotSetMsg", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_Password() As String
        Get
            Return ResourceManager.GetString("LoginControl_Password", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_Profile() As String
        Get
            Return ResourceManager.GetString("LoginControl_Profile", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_ProfileExistsInThisFolderMsg1() As String
        Get
            Return ResourceManager.GetString("LoginControl_ProfileExistsInThisFolderMsg1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_ProfileExistsInThisFolderMsg2() As String
        Get
            Return ResourceManager.GetString("LoginControl_ProfileExistsInThisFolderMsg2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_ProfileFolderIsIncorrectMsg() As String
        Get
            Return ResourceManager.GetString("LoginControl_ProfileFolderIsIncorrectMsg", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_ProfileIsFoundMsg() As String
        Get
            Return ResourceManager.GetString("LoginControl_ProfileIsFoundMsg", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_ProfileIsNotFoundMsg() As String
        Get
            Return ResourceManager.GetString("LoginControl_ProfileIsNotFoundMsg", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_ProfileNotSetMsg() As String
        Get
            Return ResourceManager.GetString("LoginControl_ProfileNotSetMsg", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_ProfileTitle() As String
        Get
            Return ResourceManager.GetString("LoginControl_ProfileTitle", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_TestMsg() As String
        Get
            Return ResourceManager.GetString("LoginControl_TestMsg", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property LoginControl_WaitMsg() As String
        Get
            Return ResourceManager.GetString("LoginControl_WaitMsg", resourceCulture)
        End Get
    End Property
End Class
