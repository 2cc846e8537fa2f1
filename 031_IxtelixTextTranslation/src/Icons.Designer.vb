Option Strict On
Option Explicit On

''' <summary>
''' Strongly typed access to the message icons in Icons.resx: info, excl(amation), stop and ampel,
''' each in the IXTELIX and the Sage set.
''' </summary>
<Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
Friend Class Icons

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If resourceMan Is Nothing Then
                resourceMan = New Global.System.Resources.ResourceManager("Ixtelix.TextTranslation.Icons", GetType(Icons).Assembly)
            End If
            Return resourceMan
        End Get
    End Property

    Private Shared Function GetIcon(name As String) As Global.System.Drawing.Icon
        Return CType(ResourceManager.GetObject(name), Global.System.Drawing.Icon)
    End Function

    Friend Shared ReadOnly Property info_ixtelix() As Global.System.Drawing.Icon
        Get
            Return GetIcon("info_ixtelix")
        End Get
    End Property

    Friend Shared ReadOnly Property info_sage() As Global.System.Drawing.Icon
        Get
            Return GetIcon("info_sage")
        End Get
    End Property

    Friend Shared ReadOnly Property excl_ixtelix() As Global.System.Drawing.Icon
        Get
            Return GetIcon("excl_ixtelix")
        End Get
    End Property

    Friend Shared ReadOnly Property excl_sage() As Global.System.Drawing.Icon
        Get
            Return GetIcon("excl_sage")
        End Get
    End Property

    Friend Shared ReadOnly Property stop_ixtelix() As Global.System.Drawing.Icon
        Get
            Return GetIcon("stop_ixtelix")
        End Get
    End Property

    Friend Shared ReadOnly Property stop_sage() As Global.System.Drawing.Icon
        Get
            Return GetIcon("stop_sage")
        End Get
    End Property

    Friend Shared ReadOnly Property ampel_ixtelix() As Global.System.Drawing.Icon
        Get
            Return GetIcon("ampel_ixtelix")
        End Get
    End Property

    Friend Shared ReadOnly Property ampel_sage() As Global.System.Drawing.Icon
        Get
            Return GetIcon("ampel_sage")
        End Get
    End Property
End Class
