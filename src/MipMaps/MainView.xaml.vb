Namespace MipMaps
  Partial Public Class MainView

  End Class
End Namespace
