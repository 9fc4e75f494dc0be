Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The program's images (blank placeholders), read from My Project/Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("HL7SQL_ListenerConfig.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Antenna132() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Antenna132", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property BlueGlobe32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("BlueGlobe32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DownloadBlue48() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DownloadBlue48", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DownloadGreen48() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DownloadGreen48", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Exit32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Exit32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Help() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Help", resourceCulture), System.Drawing.Bitmap)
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

        Friend ReadOnly Property IMAGELIST_FOLDERPLUS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_FOLDERPLUS", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_GREENBULLET() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_GREENBULLET", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_GREYBULLET() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_GREYBULLET", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_HAND() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_HAND", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_HELP() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_HELP", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_INFO() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_INFO", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_LIGHTNING() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_LIGHTNING", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_LISTENER() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_LISTENER", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_MAGICWAND() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_MAGICWAND", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_NOTEPAD() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_NOTEPAD", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_OPENFOLDER() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_OPENFOLDER", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_PRINT() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_PRINT", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_REDBULLET() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_REDBULLET", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_RELOAD() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_RELOAD", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_SERVICE() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_SERVICE", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_UTILITYDOC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_UTILITYDOC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Monitor1C32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Monitor1C32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PlayHS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PlayHS", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PurpleMonitor32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PurpleMonitor32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RouterSim48() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("RouterSim48", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property StopHS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("StopHS", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property tick_16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("tick_16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
