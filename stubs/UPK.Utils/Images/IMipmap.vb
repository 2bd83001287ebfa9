' Stands in for the maker's UPK.Utils library.
Namespace Images
    ''' <summary>
    ''' The size of a mip, whatever holds it (a package texture's mips implement it).
    ''' </summary>
    Public Interface IMipmap
        ReadOnly Property SizeX As UInteger
        ReadOnly Property SizeY As UInteger
    End Interface
End Namespace
