Namespace Repositories
    ''' <summary>
    ''' The textures of a set of packages, by texture id.
    ''' </summary>
    Public Interface ITextureRepository
        ReadOnly Property IdentifiedTextures As IEnumerable(Of IdentifiedTexture)
    End Interface
End Namespace
