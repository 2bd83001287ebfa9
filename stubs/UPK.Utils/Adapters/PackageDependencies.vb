' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.Linq
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Adapters
    Partial Public Interface IPackageAdapter
        ''' <summary>The packages whose objects this one imports: the names of its outermost imports.</summary>
        ReadOnly Property ParentPackageNames As IEnumerable(Of String)
        ''' <summary>
        ''' The textures whose mips lie in another package: a mip stored in a separate file while
        ''' the texture names no TFC (GetTFCName gives Nothing).
        ''' </summary>
        ReadOnly Property ProxyTextures As IEnumerable(Of ITexture2DAdapter)
        ''' <summary>The TFC names of the textures with mips in a TFC.</summary>
        ReadOnly Property TFCNames As IEnumerable(Of String)
    End Interface

    Partial Public Class PackageAdapter

        Public ReadOnly Property ParentPackageNames As IEnumerable(Of String) Implements IPackageAdapter.ParentPackageNames
            Get
                Return _package.ObjectImports.Where(Function(x) x.OuterIndex = 0).Select(Function(x) x.Name).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            End Get
        End Property

        Public ReadOnly Property ProxyTextures As IEnumerable(Of ITexture2DAdapter) Implements IPackageAdapter.ProxyTextures
            Get
                Return GetTextures().Where(Function(x) GetSeparateMipIndexes(x).Any(Function(i) x.GetTFCName(Nothing, i) Is Nothing)).ToList()
            End Get
        End Property

        Public ReadOnly Property TFCNames As IEnumerable(Of String) Implements IPackageAdapter.TFCNames
            Get
                Return GetTextures().SelectMany(Function(x) GetSeparateMipIndexes(x).Select(Function(i) x.GetTFCName(Nothing, i))).
                    Where(Function(x) x IsNot Nothing).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            End Get
        End Property

        ''' <summary>The indexes (as GetTFCName takes them) of the texture's mips stored in a separate file.</summary>
        Private Shared Function GetSeparateMipIndexes(texture As ITexture2DAdapter) As IEnumerable(Of Integer)
            Return texture.GetMipmaps(MipLoadMode.All, AccessMode.Default, False).
                Select(Function(x, i) If(x.StorageType = BulkDataStorageType.TextureFileCache, i, -1)).Where(Function(i) i >= 0)
        End Function

    End Class
End Namespace
