Namespace My.Resources

    ''' <summary>
    ''' The project's resources (My Project/Resources.resx), by name.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Prisalia.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property favicon() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("favicon", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property prisaliapng() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("prisaliapng", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property pastille() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("pastille", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property icon_close() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("icon_close", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property icon_close_hover() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("icon_close_hover", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property icon_favicon() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("icon_favicon", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dragtab() As Byte()
            Get
                Return CType(ResourceManager.GetObject("dragtab", resourceCulture), Byte())
            End Get
        End Property

        Friend ReadOnly Property exclamation() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("exclamation", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property websocket() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("websocket", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module

End Namespace
