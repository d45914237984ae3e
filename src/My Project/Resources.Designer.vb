' My.Resources: the images of My Project\Resources.resx.
Namespace My.Resources
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("PBPrint.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property arrowGreenDown() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrowGreenDown"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrowGreenup() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrowGreenup"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
