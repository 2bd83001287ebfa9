Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages

Namespace Textures
    ''' <summary>
    ''' The mips of a texture, each with its image data; the selected mip shows its image.
    ''' </summary>
    Public Class MipmapsViewModel
        Inherits MipmapListViewModel

        Private ReadOnly _texture As ITexture2DAdapter
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _showMD5 As Boolean

        ''' <param name="showMD5">Shows each mip's checksum (in Development mode).</param>
        Public Sub New(texture As ITexture2DAdapter, externalStorageResolver As IExternalStorageResolver, showMD5 As Boolean)
            If texture Is Nothing Then Throw New ArgumentNullException(NameOf(texture))
            If externalStorageResolver Is Nothing Then Throw New ArgumentNullException(NameOf(externalStorageResolver))

            _texture = texture
            _externalStorageResolver = externalStorageResolver
            _showMD5 = showMD5
        End Sub

        ''' <summary>
        ''' Reads the mips with their image data, up to the first of an unsupported size, and
        ''' selects the first that is not empty.
        ''' </summary>
        Public Sub Initialize()
            Dim mips = _texture.GetMipmaps(MipLoadMode.All, AccessMode.Read, False).ToArray()
            For i = 0 To mips.Length - 1
                Dim imageData = mips(i).GetImageData(_externalStorageResolver, False)
                _items.Add(New MipMaps.MainViewModel(_texture, _texture.GetTFCName(_externalStorageResolver, i), _externalStorageResolver,
                                                     mips(i), imageData, mips.Length = 1, _showMD5))
                If Not mips(i).IsSupportedSize Then Exit For
            Next
            OnPropertyChanged(NameOf(Items))
            SelectedItem = _items.FirstOrDefault(Function(x) Not x.IsEmpty)
        End Sub

    End Class
End Namespace
