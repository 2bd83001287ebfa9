' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic

Namespace Adapters.Objects.Textures
    ''' <summary>
    ''' Pixel formats, named after the engine's PF_* values without the prefix. FMT_UNKNOWN: the
    ''' texture names no format (or PF_Unknown); Unknown: it names one the stand-in does not know.
    ''' HDR stands for PF_FloatRGB and PF_FloatRGBA, R32_Float for PF_R32F.
    ''' </summary>
    Public Enum UPixelFormat
        FMT_UNKNOWN
        Unknown
        DXT1
        DXT3
        DXT5
        A8R8G8B8
        G8
        V8U8
        R32_Float
        HDR
    End Enum

    ''' <summary>The kind of a texture; mega and virtual textures cannot be exported.</summary>
    Public Enum TextureType
        Texture2D
        MegaTexture
        VirtualTexture
    End Enum

    ''' <summary>What the program needs to know of a pixel format.</summary>
    Public NotInheritable Class UPixelFormatUtils

        Private Sub New()
        End Sub

        Public Shared Function GetHasAlphaChannel(pixelFormat As UPixelFormat) As Boolean
            Return pixelFormat = UPixelFormat.DXT3 OrElse pixelFormat = UPixelFormat.DXT5 OrElse pixelFormat = UPixelFormat.A8R8G8B8
        End Function

    End Class

    ''' <summary>Where the data of a texture's mips lies, over all its mips that hold data.</summary>
    Public Enum StorageType
        ''' <summary>No mip holds data.</summary>
        None
        ''' <summary>Every mip in the package.</summary>
        Local
        ''' <summary>Every mip in the texture file cache.</summary>
        TextureFileCache
        ''' <summary>Some mips in the package, the others in the texture file cache.</summary>
        SplitTextures
    End Enum

    ''' <summary>The storage types whose mips the stand-in can reach.</summary>
    Public NotInheritable Class StorageTypes

        Public Shared ReadOnly Property SupportedStorageType As IReadOnlyCollection(Of StorageType) =
            {StorageType.Local, StorageType.TextureFileCache, StorageType.SplitTextures}

        Private Sub New()
        End Sub

    End Class

    ''' <summary>Where the data of one mip lies.</summary>
    Public Enum BulkDataStorageType
        ''' <summary>The mip is empty.</summary>
        None
        Local
        TextureFileCache
    End Enum

    ''' <summary>Which mips GetMipmaps returns, and in what order.</summary>
    Public Enum MipLoadMode
        ''' <summary>Every mip as stored, empty ones included.</summary>
        All
        ''' <summary>The mips holding data, largest first.</summary>
        FromHighestQuality
        ''' <summary>Only the smallest mip holding data.</summary>
        Smallest
    End Enum

    ''' <summary>
    ''' What the caller does with the mips: Default looks at them, Read goes on to read their image
    ''' data. The stand-in reads image data only on GetImageData, so both give the same mips.
    ''' </summary>
    Public Enum AccessMode
        [Default]
        Read
    End Enum
End Namespace
