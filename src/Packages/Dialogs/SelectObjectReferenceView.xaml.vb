' Code-behind for the object reference dialog view; it adds no behavior.
Namespace Packages.Dialogs
  Public Class SelectObjectReferenceView

  End Class
End Namespace
