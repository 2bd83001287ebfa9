' Stands in for the maker's UPK.Utils library.
Namespace Images
    ''' <summary>
    ''' One mip of a DDS file: its size and its bytes as stored in the file.
    ''' </summary>
    Public Interface IDDSFileMip
        ReadOnly Property SizeX As UInteger
        ReadOnly Property SizeY As UInteger
        ReadOnly Property RawImageData As Byte()
    End Interface
End Namespace
