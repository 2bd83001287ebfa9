Namespace TexturePacks
    ''' <summary>
    ''' The detail of a texture pack row: the DDS file and the texture it replaces, and the DDS
    ''' file's mips; the selected mip shows its image.
    ''' </summary>
    Public Class DDSViewModel
        Inherits Textures.MipmapListViewModel

        Private ReadOnly _key As String
        Private ReadOnly _textureInfo As TextureImportInfo

        ''' <summary>
        ''' Reads the image data of the DDS file's mips. Nothing is selected: the view selects the
        ''' first mip.
        ''' </summary>
        Public Sub New(key As String, textureInfo As TextureImportInfo)
            If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
            If textureInfo Is Nothing Then Throw New ArgumentNullException(NameOf(textureInfo))

            _key = key
            _textureInfo = textureInfo
            Dim dds = textureInfo.DDSTextureInfo
            For Each mip In dds.Mipmaps
                _items.Add(New MipMaps.MainViewModel(mip, dds.PixelFormat, dds.Mipmaps.Count = 1, True))
            Next
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return _key
            End Get
        End Property

        Public ReadOnly Property TextureInfo As TextureImportInfo
            Get
                Return _textureInfo
            End Get
        End Property

    End Class
End Namespace
