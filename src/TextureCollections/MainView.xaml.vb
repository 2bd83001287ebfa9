Namespace TextureCollections
    Partial Public Class MainView

    End Class
End Namespace
