Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The project's images (blank placeholders), read from My Project/Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("UPSQLListenerMonitor.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property Help1_16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Help1_16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_BALLS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_BALLS", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_BLUEBULLET() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_BLUEBULLET", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_COPY() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_COPY", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_DATABASE() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_DATABASE", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_DATASOURCE() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_DATASOURCE", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_DESTINATION() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_DESTINATION", resourceCulture), System.Drawing.Bitmap)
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

        Friend ReadOnly Property IMAGELIST_HOME() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_HOME", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_INFO32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_INFO32", resourceCulture), System.Drawing.Bitmap)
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

        Friend ReadOnly Property IMAGELIST_POSTOFFICE() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_POSTOFFICE", resourceCulture), System.Drawing.Bitmap)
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

        Friend ReadOnly Property IMAGELIST_REFRESH() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_REFRESH", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_RELOAD() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_RELOAD", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_ROUTER() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_ROUTER", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_RSSBLUE() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_RSSBLUE", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_RSSGREEN() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_RSSGREEN", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_RSSGREY() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_RSSGREY", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_RSSRED() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_RSSRED", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_RSSYELLOW() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_RSSYELLOW", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_RUBBISH() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_RUBBISH", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_SATELLITE() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_SATELLITE", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_SAVEALL() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_SAVEALL", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_SEARCH() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_SEARCH", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_SERVICE() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_SERVICE", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_TRANSFORM() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_TRANSFORM", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_UTILITYDOC() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_UTILITYDOC", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_VISUALSTUDIO() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_VISUALSTUDIO", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_WARNING() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_WARNING", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMAGELIST_WORLDJACK() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMAGELIST_WORLDJACK", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
