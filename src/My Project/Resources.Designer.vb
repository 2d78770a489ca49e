Namespace My.Resources

    'Typed access to the program's resources (My Project\Resources.resx).
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("SMSBxx2.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property usb_connected_16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("usb_connected_16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property usb_disconnected_16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("usb_disconnected_16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property de() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("de"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property en() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("en"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fr() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fr"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property it() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("it"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img0() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img0"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img1"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img2"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img3() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img3"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img4() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img4"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img5() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img5"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img6() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img6"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img7() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img7"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property FactoryFile() As Byte()
            Get
                Return CType(ResourceManager.GetObject("FactoryFile"), Byte())
            End Get
        End Property

        Friend ReadOnly Property SMSBxx2_V3_P1_202() As Byte()
            Get
                Return CType(ResourceManager.GetObject("SMSBxx2_V3_P1_202"), Byte())
            End Get
        End Property

        Friend ReadOnly Property SMSBxx2_V3_P2_202() As Byte()
            Get
                Return CType(ResourceManager.GetObject("SMSBxx2_V3_P2_202"), Byte())
            End Get
        End Property

        Friend ReadOnly Property mphidflash() As Byte()
            Get
                Return CType(ResourceManager.GetObject("mphidflash"), Byte())
            End Get
        End Property
    End Module
End Namespace
