' Stands in for the maker's UPK.Utils library.
Namespace Compressions
    ''' <summary>
    ''' The compression of a package's chunks, as the engine stores it in the summary.
    ''' </summary>
    Public Enum CompressionFlag
        None = 0
        ZLIB = 1
        LZO = 2
        LZX = 4
    End Enum
End Namespace
