Namespace TexturePacks
    Partial Public Class MainView

    End Class
End Namespace
