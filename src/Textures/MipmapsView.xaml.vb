Namespace Textures
    Partial Public Class MipmapsView

    End Class
End Namespace
