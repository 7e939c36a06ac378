Namespace My.Resources
    ''' <summary>
    ''' The images of the part (My\Resources\Resources.resx; placeholders).
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Begehung.Core.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ArrowCheckIn() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ArrowCheckIn"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ArrowCheckOut() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ArrowCheckOut"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property base_checkmark_32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("base_checkmark_32"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Delete_16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Delete_16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ApplyElements() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ApplyElements"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Plus_16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Plus_16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PlugIn() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PlugIn"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
