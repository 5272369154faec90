Namespace My.Resources

    ''' <summary>
    ''' The program's images, read from the Resources.resx resources.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("CalneFen.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("blue"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
