Option Strict On
Option Explicit On

Namespace My.Resources

    'Imágenes de Resources.resx (My.Resources).
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("WInHacha.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property winhacha() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("winhacha"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property hacha_animado() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("hacha_animado"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
