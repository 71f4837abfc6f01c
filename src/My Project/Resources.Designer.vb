Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The project's resources from Resources.resx, strongly typed.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("selriNia.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property con_o() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("con_o"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property con_x1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("con_x1"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property goodoc() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("goodoc"), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
