Namespace My.Resources

    ''' <summary>The menu images of fMain (blank placeholders).</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ArchivExplorerAdministrator.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property NewDocumentHS() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("NewDocumentHS", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property openHS() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("openHS", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MoveToFolderHS() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MoveToFolderHS", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ProtectFormHS1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ProtectFormHS1", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SaveAll() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("SaveAll", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ProtectFormHS() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ProtectFormHS", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property flag_icon_german() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("flag_icon_german", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property flag_icon_english() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("flag_icon_english", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
