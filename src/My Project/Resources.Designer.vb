Namespace My.Resources

    ''' <summary>
    ''' The pictures and sounds of Resources.resx. Each is a blank placeholder file in the
    ''' Resources folder.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ArchaeologyDig.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property coin() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("coin"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bead() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bead"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property trinket() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("trinket"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Brush() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Brush")
            End Get
        End Property

        Friend ReadOnly Property found() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("found")
            End Get
        End Property

        Friend ReadOnly Property COMPLETE() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("COMPLETE")
            End Get
        End Property

    End Module

End Namespace
