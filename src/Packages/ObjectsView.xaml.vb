Namespace Packages
  Partial Public Class ObjectsView

  End Class
End Namespace
