Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the images in Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Flex_Voicekeyer.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property AudioImport() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("AudioImport"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property AutoRepeat() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("AutoRepeat"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property center() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("center"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _exit() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("exit"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property folderopen() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("folderopen"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Keyboard50() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Keyboard50"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property play() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("play"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property record() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("record"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property rename() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("rename"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
