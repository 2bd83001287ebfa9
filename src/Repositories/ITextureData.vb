Imports UPK.Utils.Adapters.Objects.Textures

Namespace Repositories
    ''' <summary>
    ''' What the repository found out about the data of a texture instance.
    ''' </summary>
    Public Interface ITextureData
        ''' <summary>The first used mip lies in a TFC that cannot be found.</summary>
        ReadOnly Property IsMissingTFC As Boolean
        ''' <summary>The first used mip can be read and exported: a supported storage and pixel format.</summary>
        ReadOnly Property IsSupported As Boolean
        ''' <summary>Always True for the base game; for a DLC, True when the data lies in the base game's TFC.</summary>
        ReadOnly Property IsMainGame As Boolean
        ''' <summary>The mips are damaged or the TFC is missing.</summary>
        ReadOnly Property HasError As Boolean
        ''' <summary>Without error, but not supported.</summary>
        ReadOnly Property HasWarning As Boolean
        ReadOnly Property TextureType As TextureType
        ''' <summary>The largest mip that holds data; Nothing when none does or the mips are damaged.</summary>
        ReadOnly Property FirstUsedMipmap As IMipmapAdapter
    End Interface
End Namespace
