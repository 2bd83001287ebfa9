Namespace Repositories
''' <summary>
''' How the texture repository tells apart textures that share an id.
''' </summary>
Public Enum DuplicateIdCheckMode
    None
    MipmapProperties
    ImageDataCheckSum
End Enum
End Namespace
