Namespace My.Resources

    ''' <summary>
    ''' The project's images, read from Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("MRConv.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ButtonBack() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ButtonBack"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ButtonBackHover() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ButtonBackHover"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
