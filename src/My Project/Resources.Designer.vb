Namespace My.Resources

    ''' <summary>
    ''' The add-in's images (Resources.resx): the logo for the bars and About.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("LanteRa.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Logo_whiteBG() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Logo_whiteBG"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property zalmenia_logo() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("zalmenia_logo"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property zalmenia_logo_Mask() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("zalmenia_logo_Mask"), Global.System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
