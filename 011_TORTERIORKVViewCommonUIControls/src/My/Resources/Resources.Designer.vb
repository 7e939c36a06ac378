Namespace My.Resources

    ''' <summary>
    ''' The images of the part (My\Resources\Resources.resx).
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("TORTERIO.RKVView.CommonUIControls.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property help() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("help"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property icon_save() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("icon_save"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
