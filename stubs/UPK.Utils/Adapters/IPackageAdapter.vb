' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Materials
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles

Namespace Adapters
    ''' <summary>
    ''' A package whose header is read: its tables, and its objects read on demand (and cached
    ''' until ClearCache).
    ''' </summary>
    Public Interface IPackageAdapter
        ReadOnly Property FileInfo As FileInfo
        ReadOnly Property PackageNameWithoutExtension As String
        ''' <summary>The file's path below the package folder, or its name when there is no folder or it lies outside.</summary>
        ReadOnly Property RelativePathFileName As String
        ''' <summary>May be Nothing for a package outside any game.</summary>
        ReadOnly Property PackageFolder As IPackageFolder
        ReadOnly Property Profile As IPackageProfile
        ReadOnly Property Names As NameTable
        ReadOnly Property ObjectImports As IReadOnlyList(Of IObjectImportAdapter)
        ReadOnly Property ObjectExports As IReadOnlyList(Of IObjectExportAdapter)

        ''' <summary>The object of an export, read from the package.</summary>
        Function GetObject(export As IObjectExportAdapter) As IObjectAdapter
        Function GetTextures() As IEnumerable(Of ITexture2DAdapter)
        ''' <summary>The textures whose Id is one of ids.</summary>
        Function GetTextures(ids As String()) As IEnumerable(Of ITexture2DAdapter)
        Function GetMaterials() As IEnumerable(Of IMaterialAdapter)
        Function GetMaterialInstanceConstants() As IEnumerable(Of IMaterialInstanceConstantAdapter)
        Function GetStaticMeshes() As IEnumerable(Of IStaticMeshAdapter)
        Function GetSkeletalMeshes() As IEnumerable(Of ISkeletalMeshAdapter)
        ''' <summary>The exports of the StaticMesh class, without reading them.</summary>
        Function GetStaticMeshObjectExports() As IEnumerable(Of IObjectExportAdapter)
        ''' <summary>The exports of the skeletal mesh classes, without reading them.</summary>
        Function GetSkeletalMeshObjectExports() As IEnumerable(Of IObjectExportAdapter)
        ''' <summary>Forgets the objects read so far.</summary>
        Sub ClearCache()
        ''' <summary>
        ''' The path name of the export or import at an object index, "None" for 0, Nothing for an
        ''' index outside the tables.
        ''' </summary>
        Function GetObjectReferenceString(index As Integer) As String
    End Interface

    ''' <summary>
    ''' Gives the text of name table entries.
    ''' </summary>
    Public Interface INameProvider
        Function HasIndex(index As Integer) As Boolean
        Function GetName(index As Integer) As String
    End Interface

    ''' <summary>
    ''' A package's name table; it is its own name provider.
    ''' </summary>
    Public NotInheritable Class NameTable
        Implements INameProvider

        Friend Sub New(names As IReadOnlyList(Of String))
            Me.Names = names
        End Sub

        Public ReadOnly Property Names As IReadOnlyList(Of String)

        Public ReadOnly Property NameProvider As INameProvider
            Get
                Return Me
            End Get
        End Property

        Public Function HasIndex(index As Integer) As Boolean Implements INameProvider.HasIndex
            Return index >= 0 AndAlso index < Names.Count
        End Function

        Public Function GetName(index As Integer) As String Implements INameProvider.GetName
            Return Names(index)
        End Function
    End Class
End Namespace
