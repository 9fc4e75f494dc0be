Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The panel's images (blank placeholders), read from My Project/Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("UltraPortCalviRexServer.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property DataContainer_MoveNextHS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DataContainer_MoveNextHS", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property StopHS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("StopHS", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property toolsA32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("toolsA32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_HELP() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_HELP", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_WARNING() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_WARNING", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_BLUEBULLET() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_BLUEBULLET", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_EXIT() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_EXIT", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property minusbutton32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("minusbutton32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_REDBULLET() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_REDBULLET", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_LISTENER() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_LISTENER", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
