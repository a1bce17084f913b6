Namespace My.Resources

    'Imágenes de "My Project/Resources.resx" para las columnas de conexión y de borrado del grid
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("TachoDirect.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property checked() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("checked"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property unchecked() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("unchecked"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property trash() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("trash"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
