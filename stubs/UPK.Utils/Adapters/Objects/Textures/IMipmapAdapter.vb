' Stands in for the maker's UPK.Utils library.
Namespace Adapters.Objects.Textures
    ''' <summary>
    ''' One mip of a texture.
    ''' </summary>
    Public Interface IMipmapAdapter
        ReadOnly Property SizeX As UInteger
        ReadOnly Property SizeY As UInteger
        ReadOnly Property IsEmpty As Boolean
        ReadOnly Property StorageType As BulkDataStorageType
    End Interface

    ''' <summary>
    ''' A mip as stored: bulk flags (0x01 in the TFC, 0x20 empty), element count, size on disk,
    ''' offset in the package or the TFC, and where its bytes were found when in the package.
    ''' </summary>
    Friend NotInheritable Class Mipmap
        Implements IMipmapAdapter

        Public Const InTextureFileCacheFlag As UInteger = &H1UI
        Public Const EmptyFlag As UInteger = &H20UI

        Public Sub New(bulkDataFlags As UInteger, elementCount As Integer, sizeOnDisk As Integer, offsetInFile As Integer,
                       dataPosition As Long, sizeX As UInteger, sizeY As UInteger)
            Me.BulkDataFlags = bulkDataFlags
            Me.ElementCount = elementCount
            Me.SizeOnDisk = sizeOnDisk
            Me.OffsetInFile = offsetInFile
            Me.DataPosition = dataPosition
            Me.SizeX = sizeX
            Me.SizeY = sizeY
        End Sub

        Public ReadOnly Property BulkDataFlags As UInteger
        Public ReadOnly Property ElementCount As Integer
        Public ReadOnly Property SizeOnDisk As Integer
        Public ReadOnly Property OffsetInFile As Integer
        Public ReadOnly Property DataPosition As Long
        Public ReadOnly Property SizeX As UInteger Implements IMipmapAdapter.SizeX
        Public ReadOnly Property SizeY As UInteger Implements IMipmapAdapter.SizeY

        Public ReadOnly Property IsEmpty As Boolean Implements IMipmapAdapter.IsEmpty
            Get
                Return (BulkDataFlags And EmptyFlag) <> 0
            End Get
        End Property

        Public ReadOnly Property StorageType As BulkDataStorageType Implements IMipmapAdapter.StorageType
            Get
                If IsEmpty Then Return BulkDataStorageType.None
                If (BulkDataFlags And InTextureFileCacheFlag) <> 0 Then Return BulkDataStorageType.TextureFileCache
                Return BulkDataStorageType.Local
            End Get
        End Property

    End Class
End Namespace
