' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports UPK.Utils.Adapters.Objects.Meshes.DiffuseMaterialResolvers
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes

Namespace Adapters.Objects.Meshes
    ''' <summary>
    ''' A static or skeletal mesh: its levels of detail, the materials its sections use and, for a
    ''' skeletal mesh, its bones. Known after Read.
    ''' </summary>
    Public Interface IMeshAdapter
        Inherits IObjectAdapter

        Function GetLODs() As IEnumerable(Of IMeshLODAdapter)
        ''' <summary>The material references of all sections, each once, in the order met.</summary>
        Function GetUniqueMaterialReferences() As IEnumerable(Of IObjectReferenceAdapter)
        ''' <summary>For each unique material reference, the diffuse texture found for it.</summary>
        Function GetDiffuseMaterials() As IEnumerable(Of ResolvingResult)
        ''' <summary>The name of the root bone; Nothing for a mesh without bones.</summary>
        Function GetBoneName() As String
        ''' <summary>The bones below the root bone, in skeleton order (ToString gives the name).</summary>
        Function GetSkeletonBoneNames() As IEnumerable(Of FMeshBone)
    End Interface

    ''' <summary>
    ''' One level of detail: a vertex buffer (positions, normals, UV sets), an index buffer of
    ''' triangles and the sections that split it by material.
    ''' </summary>
    Public Interface IMeshLODAdapter
        ReadOnly Property VertexType As VertexType
        ReadOnly Property UVType As UVType
        ReadOnly Property NormalType As NormalType
        ReadOnly Property UVSetCount As Integer
        ''' <summary>False: the stand-in layout holds no binormals.</summary>
        ReadOnly Property HasBinormals As Boolean
        ''' <summary>False: the stand-in layout holds no vertex colors.</summary>
        ReadOnly Property HasVertexColors As Boolean
        ''' <summary>False: the stand-in layout holds no edges.</summary>
        ReadOnly Property HasEdges As Boolean
        ReadOnly Property EdgeCount As Integer

        Function GetPositions() As IEnumerable(Of FVector)
        ''' <summary>Three vertex indices per triangle.</summary>
        Function GetTriangleIndices() As IEnumerable(Of Integer)
        Function GetMeshSections() As IEnumerable(Of IMeshSectionAdapter)
    End Interface

    ''' <summary>
    ''' The triangles of a LOD drawn with one material. Positions, Normals and GetUVs are the LOD's
    ''' whole vertex buffer; TriangleIndices index into it.
    ''' </summary>
    Public Interface IMeshSectionAdapter
        ReadOnly Property MaterialReference As IObjectReferenceAdapter
        ReadOnly Property Positions As IEnumerable(Of FVector)
        ReadOnly Property Normals As IEnumerable(Of FVector)
        ReadOnly Property TriangleIndices As IEnumerable(Of Integer)
        ''' <summary>Where the diffuse texture of the section's material was found.</summary>
        ReadOnly Property DiffuseReferenceType As ReferenceType
        ''' <summary>The diffuse texture; Nothing unless DiffuseReferenceType is Local.</summary>
        ReadOnly Property DiffuseMaterial As ITexture2DAdapter

        Function GetUVs(index As Integer) As IEnumerable(Of FMeshUVFloat)
    End Interface

    Public Interface IStaticMeshAdapter
        Inherits IMeshAdapter
    End Interface

    Public Interface ISkeletalMeshAdapter
        Inherits IMeshAdapter

        ''' <summary>The value of the mesh's Origin property (a Vector); Nothing when it has none.</summary>
        ReadOnly Property MeshOrigin As FVector
        ''' <summary>The value of the mesh's RotOrigin property (a Rotator); Nothing when it has none.</summary>
        ReadOnly Property MeshRotation As FRotator
    End Interface

    ''' <summary>Where the diffuse texture of a material lies.</summary>
    Public Enum ReferenceType
        ''' <summary>No material, or a material that references no texture.</summary>
        NotDefine
        ''' <summary>A texture of the mesh's package.</summary>
        Local
        ''' <summary>The material or its texture is imported from another package.</summary>
        External
    End Enum
End Namespace
