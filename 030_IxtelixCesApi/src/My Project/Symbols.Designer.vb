Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class Symbols

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Ixtelix.Ces.Api.Symbols", GetType(Symbols).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property Cancel_48() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Cancel_48", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend Shared ReadOnly Property Checked_48() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Checked_48", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend Shared ReadOnly Property Minus_Filled_50() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Minus_Filled_50", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Class
End Namespace
