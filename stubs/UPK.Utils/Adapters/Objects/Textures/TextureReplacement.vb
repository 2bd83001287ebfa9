' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images
Imports UPK.Utils.TexturePacks
Imports UPK.Utils.TexturePacks.TFCs

Namespace Adapters.Objects.Textures
    Partial Public Interface ITexture2DAdapter
        Function GetTextureInfo() As TextureInfo
        ''' <summary>
        ''' The DDS file that is to replace the texture, checked against it: InvalidDataException
        ''' with the import error message when it cannot.
        ''' </summary>
        Function GetDDSTextureData(ddsFile As FileInfo) As IDDSFile
        ''' <summary>
        ''' Appends the mips of the DDS file that is to replace the texture to a TFC of the texture
        ''' pack in directory, and gives the texture's mapping entry. A texture with mips in a TFC
        ''' goes to the pack's TFC of that name (externalFactory); one whose data lies in its package
        ''' goes to the pack's own TFC of packageFolder's component (localFactory) when the game
        ''' enables custom TFCs, else InvalidOperationException.
        ''' </summary>
        ''' <param name="version">The mapping file's version; the stand-in writes MappingFile.CurrentVersion only.</param>
        Function GetExportTextureEntry(ddsFile As FileInfo, directory As DirectoryInfo, packageFolder As IPackageFolder, version As Integer,
                                       enableCustomTFCs As Boolean, localFactory As LocalTFCFactory, externalFactory As ExternalTFCFactory) As FTextureEntry
    End Interface

    ''' <summary>
    ''' What a DDS file that replaces a texture is checked against: the texture's pixel format and
    ''' the size of its largest mip with data (0x0 when it has none).
    ''' </summary>
    Public NotInheritable Class TextureInfo

        Friend Sub New(pixelFormat As UPixelFormat, sizeX As UInteger, sizeY As UInteger)
            Me.PixelFormat = pixelFormat
            Me.SizeX = sizeX
            Me.SizeY = sizeY
        End Sub

        Public ReadOnly Property PixelFormat As UPixelFormat
        Public ReadOnly Property SizeX As UInteger
        Public ReadOnly Property SizeY As UInteger
    End Class

    Partial Friend Class Texture2DAdapter

        ''' <summary>Where the mip list (from its count on) starts and ends in the package file.</summary>
        Friend ReadOnly Property MipsStart As Long
        Friend ReadOnly Property MipsEnd As Long

        Friend ReadOnly Property Mipmaps As IReadOnlyList(Of Mipmap)
            Get
                Return _mipmaps
            End Get
        End Property

        Public Function GetTextureInfo() As TextureInfo Implements ITexture2DAdapter.GetTextureInfo
            Dim largest = GetMipmaps(MipLoadMode.FromHighestQuality, AccessMode.Default, False).FirstOrDefault()
            Return New TextureInfo(PixelFormat, If(largest?.SizeX, 0UI), If(largest?.SizeY, 0UI))
        End Function

        Public Function GetDDSTextureData(ddsFile As FileInfo) As IDDSFile Implements ITexture2DAdapter.GetDDSTextureData
            Dim dds = Images.DDSFile.StubFromFile(ddsFile, True)
            Dim message = dds.GetImportErrorMessage(GetTextureInfo(), Package.Profile.Summary.HasBulkDataTable)
            If message IsNot Nothing Then Throw New InvalidDataException(message)
            Return dds
        End Function

        Public Function GetExportTextureEntry(ddsFile As FileInfo, directory As DirectoryInfo, packageFolder As IPackageFolder, version As Integer,
                                              enableCustomTFCs As Boolean, localFactory As LocalTFCFactory, externalFactory As ExternalTFCFactory) As FTextureEntry Implements ITexture2DAdapter.GetExportTextureEntry
            If directory Is Nothing Then Throw New ArgumentNullException(NameOf(directory))
            If localFactory Is Nothing Then Throw New ArgumentNullException(NameOf(localFactory))
            If externalFactory Is Nothing Then Throw New ArgumentNullException(NameOf(externalFactory))
            MappingFile.CheckVersion(version)

            Dim dds = GetDDSTextureData(ddsFile)
            Dim tfcName = If(_mipmaps.Any(Function(x) x.StorageType = BulkDataStorageType.TextureFileCache), GetNameValue("TextureFileCacheName"), Nothing)
            Dim tfc As TFCFile
            If tfcName IsNot Nothing Then
                tfc = externalFactory.GetFile(directory, tfcName)
            ElseIf enableCustomTFCs Then
                tfc = localFactory.GetFile(directory, packageFolder)
            Else
                Throw New InvalidOperationException("The texture's data lies in its package, and the game profile does not enable custom TFCs.")
            End If
            Return New FTextureEntry(Id, tfc.Name, PixelFormatName, dds.Mipmaps.Select(Function(x) tfc.Append(x)).ToArray())
        End Function

    End Class
End Namespace
