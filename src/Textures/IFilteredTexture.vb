Imports UPK.Utils.Adapters.Objects.Textures

Namespace Textures
    ''' <summary>
    ''' What the texture filters test a texture by.
    ''' </summary>
    Public Interface IFilteredTexture
        ReadOnly Property Id As String
        ReadOnly Property IsMissingStorage As Boolean
        ReadOnly Property IsMainGame As Boolean
        ReadOnly Property PixelFormat As UPixelFormat
        ReadOnly Property PixelFormatName As String
        ReadOnly Property TextureType As TextureType
        ''' <summary>The TFC name, or one of the UConstants storage names.</summary>
        ReadOnly Property TFC As String
    End Interface
End Namespace
