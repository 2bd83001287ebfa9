' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Textures
    ''' <summary>
    ''' Reads a Texture2D: after the properties, Int32 mip count and per mip UInt32 bulk flags,
    ''' Int32 element count, size on disk, offset, the bytes when in the package, Int32 SizeX, SizeY.
    ''' </summary>
    Friend NotInheritable Class Texture2DAdapter
        Inherits ObjectAdapter
        Implements ITexture2DAdapter

        Private Shared ReadOnly Formats As New Dictionary(Of String, UPixelFormat)(StringComparer.OrdinalIgnoreCase) From {
            {"PF_Unknown", UPixelFormat.FMT_UNKNOWN},
            {"PF_DXT1", UPixelFormat.DXT1},
            {"PF_DXT3", UPixelFormat.DXT3},
            {"PF_DXT5", UPixelFormat.DXT5},
            {"PF_A8R8G8B8", UPixelFormat.A8R8G8B8},
            {"PF_G8", UPixelFormat.G8},
            {"PF_V8U8", UPixelFormat.V8U8},
            {"PF_R32F", UPixelFormat.R32_Float},
            {"PF_FloatRGB", UPixelFormat.HDR},
            {"PF_FloatRGBA", UPixelFormat.HDR}
        }

        Private ReadOnly _mipmaps As New List(Of Mipmap)
        Private ReadOnly _packageFile As FileInfo

        ''' <param name="packageFile">The package, from which the mips stored in it are read.</param>
        Public Sub New(exportObject As IObjectExportAdapter, packageFile As FileInfo)
            MyBase.New(exportObject)
            If packageFile Is Nothing Then Throw New ArgumentNullException(NameOf(packageFile))
            _packageFile = packageFile
        End Sub

        Public ReadOnly Property EncodingProfile As ITextureEncodingProfile Implements ITexture2DAdapter.EncodingProfile

        Public ReadOnly Property PixelFormatName As String Implements ITexture2DAdapter.PixelFormatName
            Get
                Return If(GetNameValue("Format"), "PF_Unknown")
            End Get
        End Property

        Public ReadOnly Property TextureType As TextureType Implements ITexture2DAdapter.TextureType
            Get
                Return TextureType.Texture2D
            End Get
        End Property

        Public ReadOnly Property PixelFormat As UPixelFormat Implements ITexture2DAdapter.PixelFormat
            Get
                Dim format = GetNameValue("Format")
                If format Is Nothing Then Return UPixelFormat.FMT_UNKNOWN
                Dim result As UPixelFormat
                If Formats.TryGetValue(format, result) Then Return result
                Return UPixelFormat.Unknown
            End Get
        End Property

        Public ReadOnly Property StorageType As StorageType Implements ITexture2DAdapter.StorageType
            Get
                Dim storages = _mipmaps.Where(Function(x) Not x.IsEmpty).Select(Function(x) x.StorageType).Distinct().ToArray()
                If storages.Length = 0 Then Return StorageType.None
                If storages.Length > 1 Then Return StorageType.SplitTextures
                If storages(0) = BulkDataStorageType.TextureFileCache Then Return StorageType.TextureFileCache
                Return StorageType.Local
            End Get
        End Property

        Public Function GetMipmaps(loadMode As MipLoadMode, accessMode As AccessMode, validate As Boolean) As IEnumerable(Of IMipmapAdapter) Implements ITexture2DAdapter.GetMipmaps
            If Not IsRead Then Throw New InvalidOperationException($"{Id} is not read.")

            Dim used = _mipmaps.Where(Function(x) Not x.IsEmpty).OrderByDescending(Function(x) CLng(x.SizeX) * x.SizeY)
            Dim result As Mipmap()
            Select Case loadMode
                Case MipLoadMode.All
                    result = _mipmaps.ToArray()
                Case MipLoadMode.FromHighestQuality
                    result = used.ToArray()
                Case MipLoadMode.Smallest
                    result = used.Reverse().Take(1).ToArray()
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(loadMode))
            End Select

            If validate Then
                For Each mip In result
                    If mip.StorageType = BulkDataStorageType.Local AndAlso mip.OffsetInFile <> mip.DataPosition Then
                        Throw New InvalidDataException($"{Id}: a {mip.SizeX}x{mip.SizeY} mip gives offset {mip.OffsetInFile} but its bytes are at {mip.DataPosition}.")
                    End If
                    ' A mip in a separate file lies in the TFC the texture names or, with none, in its source package.
                    If mip.StorageType = BulkDataStorageType.TextureFileCache AndAlso mip.OffsetInFile < 0 Then
                        Throw New InvalidDataException($"{Id}: a {mip.SizeX}x{mip.SizeY} mip lies in a separate file at a negative offset.")
                    End If
                Next
            End If
            Return result
        End Function

        Public Function GetFirstResolvedMip(resolver As IExternalStorageResolver) As IMipmapAdapter Implements ITexture2DAdapter.GetFirstResolvedMip
            Dim tfcName = GetNameValue("TextureFileCacheName")
            Return GetMipmaps(MipLoadMode.FromHighestQuality, AccessMode.Read, False).FirstOrDefault(
                Function(x) x.StorageType = BulkDataStorageType.Local OrElse
                            (Not String.IsNullOrEmpty(tfcName) AndAlso resolver.GetTFCFile(tfcName).Exists))
        End Function

        Public Function GetTFCName(resolver As IExternalStorageResolver, mipIndex As Integer) As String Implements ITexture2DAdapter.GetTFCName
            If mipIndex < 0 OrElse mipIndex >= _mipmaps.Count Then Return Nothing
            If _mipmaps(mipIndex).StorageType <> BulkDataStorageType.TextureFileCache Then Return Nothing
            Return GetNameValue("TextureFileCacheName")
        End Function

        Protected Overrides Sub ReadClassData(reader As PackageReader, profile As IPackageProfile)
            _mipmaps.Clear()
            _MipsStart = reader.BaseStream.Position
            _EncodingProfile = New TextureEncodingProfile(profile.Platform)
            Dim count = reader.ReadInt32()
            If count < 0 OrElse count > 32 Then Throw New InvalidDataException($"{Id}: {count} mips.")

            For i = 0 To count - 1
                Dim flags = reader.ReadUInt32()
                Dim elementCount = reader.ReadInt32()
                Dim sizeOnDisk = reader.ReadInt32()
                Dim offset = reader.ReadInt32()
                Dim dataPosition = reader.BaseStream.Position
                If (flags And (Mipmap.InTextureFileCacheFlag Or Mipmap.EmptyFlag)) = 0 Then
                    If sizeOnDisk < 0 Then Throw New InvalidDataException($"{Id}: mip {i} has {sizeOnDisk} bytes.")
                    reader.Skip(sizeOnDisk)
                End If
                Dim sizeX = reader.ReadInt32()
                Dim sizeY = reader.ReadInt32()
                If sizeX < 0 OrElse sizeY < 0 Then Throw New InvalidDataException($"{Id}: mip {i} is {sizeX}x{sizeY}.")
                _mipmaps.Add(New Mipmap(flags, elementCount, sizeOnDisk, offset, dataPosition, CUInt(sizeX), CUInt(sizeY), _packageFile, GetNameValue("TextureFileCacheName")))
            Next
            _MipsEnd = reader.BaseStream.Position
        End Sub

    End Class
End Namespace
