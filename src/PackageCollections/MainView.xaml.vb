Namespace PackageCollections
  Partial Public Class MainView

  End Class
End Namespace
