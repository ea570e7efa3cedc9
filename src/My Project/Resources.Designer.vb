Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the images in Resources.resx.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Framework.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property filter_add_icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("filter_add_icon"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property filter_delete_icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("filter_delete_icon"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Search_icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Search_icon"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
