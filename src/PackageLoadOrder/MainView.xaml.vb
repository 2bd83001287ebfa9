' Code-behind for the load-order view, with no members of its own.
Namespace PackageLoadOrder
Public Class MainView
End Class
End Namespace
