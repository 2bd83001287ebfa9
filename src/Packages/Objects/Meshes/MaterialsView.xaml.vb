' Declares the materials view class, which adds no members here.
Namespace Packages.Objects.Meshes
Public Class MaterialsView
End Class
End Namespace
