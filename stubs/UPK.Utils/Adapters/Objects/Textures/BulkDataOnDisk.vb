' Stands in for the maker's UPK.Utils library.
Namespace Adapters.Objects.Textures
    ''' <summary>
    ''' Where a mip's data lies on disk: its offset in the file that holds it (the package, the
    ''' TFC, or for a proxy texture the package it takes its data from).
    ''' </summary>
    Public NotInheritable Class BulkDataOnDisk

        Friend Sub New(offset As Integer)
            Me.Offset = offset
        End Sub

        Public ReadOnly Property Offset As Integer
    End Class

    Partial Public Interface IMipmapAdapter
        ReadOnly Property BulkDataOnDisk As BulkDataOnDisk
    End Interface

    Partial Friend Class Mipmap

        Public ReadOnly Property BulkDataOnDisk As BulkDataOnDisk Implements IMipmapAdapter.BulkDataOnDisk
            Get
                Return New BulkDataOnDisk(OffsetInFile)
            End Get
        End Property

    End Class
End Namespace
