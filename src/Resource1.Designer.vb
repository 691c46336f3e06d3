' Typed access to Resource1.resx, in the shape the resource designer writes.
Namespace My.Resources

    Friend Module Resource1

        Private ReadOnly manager As New System.Resources.ResourceManager("PPT_Monitor_add_in.Resource1", GetType(Resource1).Assembly)

        Friend ReadOnly Property cynotix_icon As System.Drawing.Bitmap
            Get
                Return CType(manager.GetObject("cynotix_icon"), System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
