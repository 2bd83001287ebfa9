' Declares the skeletal mesh data view class, which adds no members here.
Namespace Packages.Objects.Meshes
Public Class SkeletalMeshDataView
End Class
End Namespace
