' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.Images

Namespace Adapters.Objects.Textures
    ''' <summary>
    ''' One mip of a texture, with its image data read from the package or the TFC on demand.
    ''' </summary>
    Public Interface IMipmapAdapter
        ReadOnly Property SizeX As UInteger
        ReadOnly Property SizeY As UInteger
        ''' <summary>The size of the last mip packed into this one; the plain layout packs none, so its own size.</summary>
        ReadOnly Property LastMipSizeX As UInteger
        ReadOnly Property LastMipSizeY As UInteger
        ''' <summary>Always 0 and False: the plain layout has no sub-mips.</summary>
        ReadOnly Property SubMipIndex As Integer
        ReadOnly Property IsSubmip As Boolean
        ReadOnly Property IsEmpty As Boolean
        ''' <summary>False for a mip without pixels (a size of 0).</summary>
        ReadOnly Property IsSupportedSize As Boolean
        ReadOnly Property StorageType As BulkDataStorageType
        ''' <summary>From the bulk flags: 0x02 ZLIB, 0x10 LZO, 0x80 LZX.</summary>
        ReadOnly Property CompressionFlag As CompressionFlag
        ''' <summary>The mip's bulk data as text: flags, element count, size and where it lies.</summary>
        ReadOnly Property ByteBulkData As String
        ''' <summary>
        ''' Reads the mip's bytes (Nothing for an empty mip); a read that fails gives HasLoadingError
        ''' and the message. With keepData the result is kept until ClearImageData.
        ''' </summary>
        Function GetImageData(resolver As IExternalStorageResolver, keepData As Boolean) As IMipmapImageData
        ''' <summary>The MD5 of the image data as hex, Nothing when there is none.</summary>
        Function GetImageDataChecksum(resolver As IExternalStorageResolver, keepData As Boolean) As String
        ''' <summary>Drops the data kept by GetImageData; with isExternalOnly only data read from a TFC.</summary>
        Sub ClearImageData(resolver As IExternalStorageResolver, isExternalOnly As Boolean)
    End Interface

    ''' <summary>
    ''' The image data of a mip, or why it could not be read.
    ''' </summary>
    Public Interface IMipmapImageData
        ReadOnly Property Data As Byte()
        ReadOnly Property HasLoadingError As Boolean
        ReadOnly Property LoadingErrorMessage As String
    End Interface

    Friend NotInheritable Class MipmapImageData
        Implements IMipmapImageData

        Public Sub New(data As Byte(), loadingErrorMessage As String)
            Me.Data = data
            Me.LoadingErrorMessage = loadingErrorMessage
        End Sub

        Public ReadOnly Property Data As Byte() Implements IMipmapImageData.Data
        Public ReadOnly Property LoadingErrorMessage As String Implements IMipmapImageData.LoadingErrorMessage

        Public ReadOnly Property HasLoadingError As Boolean Implements IMipmapImageData.HasLoadingError
            Get
                Return LoadingErrorMessage IsNot Nothing
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A mip as stored: bulk flags (0x01 in the TFC, 0x20 empty), element count, size on disk,
    ''' offset in the package or the TFC, and where its bytes were found when in the package.
    ''' </summary>
    Friend NotInheritable Class Mipmap
        Implements IMipmapAdapter, IMipmap

        Public Const InTextureFileCacheFlag As UInteger = &H1UI
        Public Const EmptyFlag As UInteger = &H20UI
        Private Shared ReadOnly CompressionBulkFlags As New Dictionary(Of UInteger, CompressionFlag) From {
            {&H2UI, CompressionFlag.ZLIB}, {&H10UI, CompressionFlag.LZO}, {&H80UI, CompressionFlag.LZX}}

        Private ReadOnly _packageFile As FileInfo
        Private ReadOnly _tfcName As String
        Private _imageData As IMipmapImageData

        ''' <param name="tfcName">The texture's TextureFileCacheName; Nothing when it has none.</param>
        Public Sub New(bulkDataFlags As UInteger, elementCount As Integer, sizeOnDisk As Integer, offsetInFile As Integer,
                       dataPosition As Long, sizeX As UInteger, sizeY As UInteger, packageFile As FileInfo, tfcName As String)
            Me.BulkDataFlags = bulkDataFlags
            Me.ElementCount = elementCount
            Me.SizeOnDisk = sizeOnDisk
            Me.OffsetInFile = offsetInFile
            Me.DataPosition = dataPosition
            Me.SizeX = sizeX
            Me.SizeY = sizeY
            _packageFile = packageFile
            _tfcName = tfcName
        End Sub

        Public ReadOnly Property BulkDataFlags As UInteger
        Public ReadOnly Property ElementCount As Integer
        Public ReadOnly Property SizeOnDisk As Integer
        Public ReadOnly Property OffsetInFile As Integer
        Public ReadOnly Property DataPosition As Long
        Public ReadOnly Property SizeX As UInteger Implements IMipmapAdapter.SizeX, IMipmap.SizeX
        Public ReadOnly Property SizeY As UInteger Implements IMipmapAdapter.SizeY, IMipmap.SizeY
        Public ReadOnly Property SubMipIndex As Integer Implements IMipmapAdapter.SubMipIndex
        Public ReadOnly Property IsSubmip As Boolean Implements IMipmapAdapter.IsSubmip

        Public ReadOnly Property LastMipSizeX As UInteger Implements IMipmapAdapter.LastMipSizeX
            Get
                Return SizeX
            End Get
        End Property

        Public ReadOnly Property LastMipSizeY As UInteger Implements IMipmapAdapter.LastMipSizeY
            Get
                Return SizeY
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IMipmapAdapter.IsEmpty
            Get
                Return (BulkDataFlags And EmptyFlag) <> 0
            End Get
        End Property

        Public ReadOnly Property IsSupportedSize As Boolean Implements IMipmapAdapter.IsSupportedSize
            Get
                Return SizeX > 0 AndAlso SizeY > 0
            End Get
        End Property

        Public ReadOnly Property StorageType As BulkDataStorageType Implements IMipmapAdapter.StorageType
            Get
                If IsEmpty Then Return BulkDataStorageType.None
                If (BulkDataFlags And InTextureFileCacheFlag) <> 0 Then Return BulkDataStorageType.TextureFileCache
                Return BulkDataStorageType.Local
            End Get
        End Property

        Public ReadOnly Property CompressionFlag As CompressionFlag Implements IMipmapAdapter.CompressionFlag
            Get
                For Each pair In CompressionBulkFlags
                    If (BulkDataFlags And pair.Key) <> 0 Then Return pair.Value
                Next
                Return CompressionFlag.None
            End Get
        End Property

        Public ReadOnly Property ByteBulkData As String Implements IMipmapAdapter.ByteBulkData
            Get
                Dim place = If(StorageType = BulkDataStorageType.TextureFileCache, $"{_tfcName}.tfc", _packageFile.Name)
                Return $"flags 0x{BulkDataFlags:X}, {ElementCount} elements, {SizeOnDisk} bytes at {OffsetInFile} in {place}"
            End Get
        End Property

        Public Function GetImageData(resolver As IExternalStorageResolver, keepData As Boolean) As IMipmapImageData Implements IMipmapAdapter.GetImageData
            If _imageData IsNot Nothing Then Return _imageData

            Dim result As MipmapImageData
            Try
                result = New MipmapImageData(ReadData(resolver), Nothing)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse
                                       TypeOf ex Is NotSupportedException OrElse TypeOf ex Is UnauthorizedAccessException
                result = New MipmapImageData(Nothing, ex.Message)
            End Try
            If keepData Then _imageData = result
            Return result
        End Function

        Public Function GetImageDataChecksum(resolver As IExternalStorageResolver, keepData As Boolean) As String Implements IMipmapAdapter.GetImageDataChecksum
            Dim data = GetImageData(resolver, keepData).Data
            Return If(data Is Nothing, Nothing, MD5.GetChecksumHexString(data))
        End Function

        Public Sub ClearImageData(resolver As IExternalStorageResolver, isExternalOnly As Boolean) Implements IMipmapAdapter.ClearImageData
            If isExternalOnly AndAlso StorageType <> BulkDataStorageType.TextureFileCache Then Return
            _imageData = Nothing
        End Sub

        ''' <summary>SizeOnDisk bytes at the mip's place in the package, or at its offset in the TFC.</summary>
        Private Function ReadData(resolver As IExternalStorageResolver) As Byte()
            If IsEmpty Then Return Nothing
            If CompressionFlag <> CompressionFlag.None Then Throw New NotSupportedException($"Compressed ({CompressionFlag}) mip data is not supported.")

            Dim file = _packageFile
            Dim offset = DataPosition
            If StorageType = BulkDataStorageType.TextureFileCache Then
                If resolver Is Nothing Then Throw New ArgumentNullException(NameOf(resolver))
                If String.IsNullOrEmpty(_tfcName) Then Throw New InvalidDataException("The mip lies in a TFC, but the texture names none.")
                file = resolver.GetTFCFile(_tfcName)
                If Not file.Exists Then Throw New FileNotFoundException($"The texture file cache {file.Name} is missing.", file.FullName)
                offset = OffsetInFile
            End If

            Using reader As New BinaryReader(New FileStream(file.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                If offset < 0 OrElse SizeOnDisk < 0 OrElse offset + SizeOnDisk > reader.BaseStream.Length Then
                    Throw New EndOfStreamException($"The {SizeOnDisk} bytes of a {SizeX}x{SizeY} mip at {offset} do not fit in {file.Name}.")
                End If
                reader.BaseStream.Position = offset
                Return reader.ReadBytes(SizeOnDisk)
            End Using
        End Function

    End Class
End Namespace
