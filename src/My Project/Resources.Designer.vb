Namespace My.Resources

    ''' <summary>
    ''' The program's images, read from Resources.resx (My Project).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("JK_Import_Wyciagow.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Piorun_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Piorun_16x16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Puste_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Puste_16x16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property STOPY_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("STOPY_16x16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Zapisz_do_Optimy_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Zapisz_do_Optimy_16x16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Importuj_Folder_32x32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Importuj_Folder_32x32"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property IMPORTUJ() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMPORTUJ"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property META_ZIELONA_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("META_ZIELONA_16x16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property META_CZERWONA_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("META_CZERWONA_16x16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property FLAGA_ZIELONA_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("FLAGA_ZIELONA_16x16"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
