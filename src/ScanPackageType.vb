''' <summary>
''' The kind of object that a package scan loads and counts.
''' </summary>
Public Enum ScanPackageType
    Textures
    Materials
    MaterialInstanceConstants
    StaticMeshes
    SkeletalMeshes
End Enum
