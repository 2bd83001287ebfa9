' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Textures
    ''' <summary>
    ''' A Texture2D object: its format, its mips and where their data lies. Known after Read.
    ''' </summary>
    Public Interface ITexture2DAdapter
        Inherits IObjectAdapter

        ''' <summary>From the Format property.</summary>
        ReadOnly Property PixelFormat As UPixelFormat
        ''' <summary>The Format property as written (PF_Unknown when there is none).</summary>
        ReadOnly Property PixelFormatName As String
        ''' <summary>Always Texture2D: the plain layout holds no mega or virtual textures.</summary>
        ReadOnly Property TextureType As TextureType
        ''' <summary>The encoding of the package's platform.</summary>
        ReadOnly Property EncodingProfile As ITextureEncodingProfile
        ReadOnly Property StorageType As StorageType
        ''' <summary>
        ''' The mips that loadMode selects; their image data is read through IMipmapAdapter.GetImageData. With validate, each returned mip is checked: a mip in the
        ''' package must have its bytes at its offset, a mip in the TFC needs a TFC name and an offset.
        ''' </summary>
        Function GetMipmaps(loadMode As MipLoadMode, accessMode As AccessMode, validate As Boolean) As IEnumerable(Of IMipmapAdapter)
        ''' <summary>
        ''' The TextureFileCacheName of the texture when mip mipIndex lies in the TFC, else Nothing.
        ''' The stand-in needs no resolver for the name (it resolves only TFC files).
        ''' </summary>
        Function GetTFCName(resolver As IExternalStorageResolver, mipIndex As Integer) As String
        ''' <summary>
        ''' The largest mip holding data that can be reached: in the package, or in a TFC file that
        ''' exists; Nothing when there is none.
        ''' </summary>
        Function GetFirstResolvedMip(resolver As IExternalStorageResolver) As IMipmapAdapter
    End Interface
End Namespace
