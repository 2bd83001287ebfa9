Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Repositories
    ''' <summary>
    ''' A texture as one package holds it.
    ''' </summary>
    Public Interface IReadOnlyTextureInstance
        ReadOnly Property Id As String
        ReadOnly Property Package As IPackageAdapter
        ReadOnly Property Texture As ITexture2DAdapter
        ReadOnly Property Data As ITextureData
    End Interface
End Namespace
