' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters.Objects.Meshes.DiffuseMaterialResolvers
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Meshes
    ''' <summary>
    ''' Reads a mesh: after the properties, Int32 LOD count; per LOD Int32 section count, per
    ''' section Int32 material (an object index), first index, triangle count; Int32 UV set count;
    ''' Int32 vertex count, per vertex position and normal (3 Single each) and 2 Single per UV set;
    ''' Int32 index count and the UInt32 indices. Write writes the sections' material references as
    ''' they are now.
    ''' </summary>
    Friend MustInherit Class MeshAdapter
        Inherits ObjectAdapter
        Implements IMeshAdapter

        Private ReadOnly _lods As New List(Of MeshLOD)
        Private ReadOnly _materials As New List(Of IObjectReferenceAdapter)
        Private _diffuseMaterials As ResolvingResult()
        Private ReadOnly _materialOffsets As New List(Of (Offset As Integer, Material As IObjectReferenceAdapter))
        Private _classDataStart As Long
        Private _readError As InvalidDataException

        Protected Sub New(exportObject As IObjectExportAdapter)
            MyBase.New(exportObject)
        End Sub

        Public Function GetLODs() As IEnumerable(Of IMeshLODAdapter) Implements IMeshAdapter.GetLODs
            If Not IsRead Then Throw New InvalidOperationException($"{Id} is not read.")
            ThrowReadError()
            Return _lods
        End Function

        Public Function GetUniqueMaterialReferences() As IEnumerable(Of IObjectReferenceAdapter) Implements IMeshAdapter.GetUniqueMaterialReferences
            ThrowReadError()
            Return _materials
        End Function

        ''' <summary>Resolved at the first call, then kept.</summary>
        Public Function GetDiffuseMaterials() As IEnumerable(Of ResolvingResult) Implements IMeshAdapter.GetDiffuseMaterials
            If _diffuseMaterials Is Nothing Then
                _diffuseMaterials = _materials.Select(Function(x) ResolvingResult.Resolve(Package, x)).ToArray()
            End If
            Return _diffuseMaterials
        End Function

        Public Overridable Function GetBoneName() As String Implements IMeshAdapter.GetBoneName
            Return Nothing
        End Function

        Public Overridable Function GetSkeletonBoneNames() As IEnumerable(Of FMeshBone) Implements IMeshAdapter.GetSkeletonBoneNames
            Return Enumerable.Empty(Of FMeshBone)()
        End Function

        Friend Function GetDiffuseMaterial(materialReference As IObjectReferenceAdapter) As ResolvingResult
            Return GetDiffuseMaterials().First(Function(x) x.MaterialReference Is materialReference)
        End Function

        Protected Overrides Sub ReadClassData(reader As PackageReader, profile As IPackageProfile)
            _lods.Clear()
            _materials.Clear()
            _materialOffsets.Clear()
            _diffuseMaterials = Nothing
            _readError = Nothing
            _classDataStart = reader.BaseStream.Position
            ' A damaged mesh is still read: GetLODs, GetUniqueMaterialReferences and
            ' GetSkeletonBoneNames throw its error, so the parts that show them show it.
            Try
                For i = 1 To ReadCount(reader, 4, "LODs")
                    _lods.Add(ReadLOD(reader))
                Next
                ReadBones(reader)
            Catch ex As InvalidDataException
                _readError = ex
            End Try
        End Sub

        ''' <summary>Reads what the kind of mesh keeps after the LODs.</summary>
        Protected Overridable Sub ReadBones(reader As PackageReader)
        End Sub

        Protected Sub ThrowReadError()
            If _readError IsNot Nothing Then Throw New InvalidDataException(_readError.Message, _readError)
        End Sub

        Protected Overrides Sub WriteClassData(writer As BinaryWriter, classData As Byte())
            Dim data = CType(classData.Clone(), Byte())
            For Each materialOffset In _materialOffsets
                BitConverter.GetBytes(materialOffset.Material.Value.Index).CopyTo(data, materialOffset.Offset)
            Next
            writer.Write(data)
        End Sub

        ''' <summary>An Int32 count of elements of elementSize bytes that must fit in what is left of the stream.</summary>
        Protected Function ReadCount(reader As PackageReader, elementSize As Integer, description As String) As Integer
            Dim count = reader.ReadInt32()
            If count < 0 OrElse CLng(count) * elementSize > reader.BaseStream.Length - reader.BaseStream.Position Then
                Throw New InvalidDataException($"{Id}: {count} {description}.")
            End If
            Return count
        End Function

        Private Function ReadLOD(reader As PackageReader) As MeshLOD
            Dim sections(ReadCount(reader, 12, "sections") - 1) As (Offset As Integer, Material As Integer, FirstIndex As Integer, TriangleCount As Integer)
            For i = 0 To sections.Length - 1
                sections(i) = (CInt(reader.BaseStream.Position - _classDataStart), reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32())
            Next

            Dim uvSetCount = ReadCount(reader, 8, "UV sets")
            Dim vertexCount = ReadCount(reader, 24 + 8 * uvSetCount, "vertices")
            Dim lod As New MeshLOD(vertexCount, uvSetCount)
            For i = 0 To vertexCount - 1
                lod.Positions(i) = ReadVector(reader)
                lod.Normals(i) = ReadVector(reader)
                For uvSet = 0 To uvSetCount - 1
                    lod.UVs(uvSet)(i) = New FMeshUVFloat(reader.ReadSingle(), reader.ReadSingle())
                Next
            Next

            lod.Indices = New Integer(ReadCount(reader, 4, "indices") - 1) {}
            For i = 0 To lod.Indices.Length - 1
                Dim index = reader.ReadUInt32()
                If index >= vertexCount Then Throw New InvalidDataException($"{Id}: index {index} of a LOD with {vertexCount} vertices.")
                lod.Indices(i) = CInt(index)
            Next

            For Each section In sections
                If section.FirstIndex < 0 OrElse section.TriangleCount < 0 OrElse section.FirstIndex + 3L * section.TriangleCount > lod.Indices.Length Then
                    Throw New InvalidDataException($"{Id}: a section of {section.TriangleCount} triangles from index {section.FirstIndex} of {lod.Indices.Length}.")
                End If
                Dim material = GetMaterial(section.Material)
                _materialOffsets.Add((section.Offset, material))
                lod.Sections.Add(New MeshSection(Me, lod, material, section.FirstIndex, section.TriangleCount))
            Next
            Return lod
        End Function

        ''' <summary>One reference per material index, shared by the sections that use it.</summary>
        Private Function GetMaterial(index As Integer) As IObjectReferenceAdapter
            Dim material = _materials.FirstOrDefault(Function(x) x.Value.Index = index)
            If material Is Nothing Then
                If Package.GetObjectReferenceString(index) Is Nothing Then Throw New InvalidDataException($"{Id}: material {index} is outside the import and export tables.")
                material = New ObjectReferenceAdapter(Package, index)
                _materials.Add(material)
            End If
            Return material
        End Function

    End Class

    Friend NotInheritable Class StaticMeshAdapter
        Inherits MeshAdapter
        Implements IStaticMeshAdapter

        Public Sub New(exportObject As IObjectExportAdapter)
            MyBase.New(exportObject)
        End Sub
    End Class

    ''' <summary>
    ''' Reads a skeletal mesh: the mesh, then Int32 bone count and per bone NameRef name, 4 Single
    ''' orientation, 3 Single position, Int32 parent index (-1 for the root).
    ''' </summary>
    Friend NotInheritable Class SkeletalMeshAdapter
        Inherits MeshAdapter
        Implements ISkeletalMeshAdapter

        Private ReadOnly _bones As New List(Of FMeshBone)

        Public Sub New(exportObject As IObjectExportAdapter)
            MyBase.New(exportObject)
        End Sub

        Public ReadOnly Property MeshOrigin As FVector Implements ISkeletalMeshAdapter.MeshOrigin
            Get
                Return GetStructValue(Of FVector)("Origin")
            End Get
        End Property

        Public ReadOnly Property MeshRotation As FRotator Implements ISkeletalMeshAdapter.MeshRotation
            Get
                Return GetStructValue(Of FRotator)("RotOrigin")
            End Get
        End Property

        Public Overrides Function GetBoneName() As String
            Return _bones.FirstOrDefault(Function(x) x.ParentIndex < 0)?.Name
        End Function

        Public Overrides Function GetSkeletonBoneNames() As IEnumerable(Of FMeshBone)
            ThrowReadError()
            Dim root = _bones.FirstOrDefault(Function(x) x.ParentIndex < 0)
            Return _bones.Where(Function(x) x IsNot root).ToArray()
        End Function

        Protected Overrides Sub ReadBones(reader As PackageReader)
            _bones.Clear()
            Dim count = ReadCount(reader, 40, "bones")
            For i = 0 To count - 1
                Dim name = reader.ReadName()
                reader.Skip(16) ' orientation
                Dim position = ReadVector(reader)
                Dim parent = reader.ReadInt32()
                If parent < -1 OrElse parent >= count Then Throw New InvalidDataException($"{Id}: bone {name} has parent {parent} of {count} bones.")
                _bones.Add(New FMeshBone(name, position, parent))
            Next
        End Sub

        Private Function GetStructValue(Of T As Class)(propertyName As String) As T
            Return Properties.Values.OfType(Of FObjectPropertyAdapter(Of T)).
                FirstOrDefault(Function(x) String.Equals(x.Name, propertyName, StringComparison.OrdinalIgnoreCase))?.Value
        End Function
    End Class

    ''' <summary>The buffers of one LOD, filled by MeshAdapter.</summary>
    Friend NotInheritable Class MeshLOD
        Implements IMeshLODAdapter

        Public Sub New(vertexCount As Integer, uvSetCount As Integer)
            Positions = New FVector(vertexCount - 1) {}
            Normals = New FVector(vertexCount - 1) {}
            UVs = Enumerable.Range(0, uvSetCount).Select(Function(x) New FMeshUVFloat(vertexCount - 1) {}).ToArray()
        End Sub

        Public ReadOnly Property Positions As FVector()
        Public ReadOnly Property Normals As FVector()
        ''' <summary>Per UV set, one coordinate per vertex.</summary>
        Public ReadOnly Property UVs As FMeshUVFloat()()
        Public Property Indices As Integer()
        Public ReadOnly Property Sections As New List(Of IMeshSectionAdapter)

        Public ReadOnly Property VertexType As VertexType Implements IMeshLODAdapter.VertexType
        Public ReadOnly Property UVType As UVType Implements IMeshLODAdapter.UVType
        Public ReadOnly Property NormalType As NormalType Implements IMeshLODAdapter.NormalType
        Public ReadOnly Property HasBinormals As Boolean Implements IMeshLODAdapter.HasBinormals
        Public ReadOnly Property HasVertexColors As Boolean Implements IMeshLODAdapter.HasVertexColors
        Public ReadOnly Property HasEdges As Boolean Implements IMeshLODAdapter.HasEdges
        Public ReadOnly Property EdgeCount As Integer Implements IMeshLODAdapter.EdgeCount

        Public ReadOnly Property UVSetCount As Integer Implements IMeshLODAdapter.UVSetCount
            Get
                Return UVs.Length
            End Get
        End Property

        Public Function GetPositions() As IEnumerable(Of FVector) Implements IMeshLODAdapter.GetPositions
            Return Positions
        End Function

        Public Function GetTriangleIndices() As IEnumerable(Of Integer) Implements IMeshLODAdapter.GetTriangleIndices
            Return Indices
        End Function

        Public Function GetMeshSections() As IEnumerable(Of IMeshSectionAdapter) Implements IMeshLODAdapter.GetMeshSections
            Return Sections
        End Function
    End Class

    ''' <summary>A range of a LOD's triangles and its material.</summary>
    Friend NotInheritable Class MeshSection
        Implements IMeshSectionAdapter

        Private ReadOnly _mesh As MeshAdapter
        Private ReadOnly _lod As MeshLOD
        Private ReadOnly _firstIndex As Integer
        Private ReadOnly _triangleCount As Integer

        Public Sub New(mesh As MeshAdapter, lod As MeshLOD, materialReference As IObjectReferenceAdapter, firstIndex As Integer, triangleCount As Integer)
            _mesh = mesh
            _lod = lod
            Me.MaterialReference = materialReference
            _firstIndex = firstIndex
            _triangleCount = triangleCount
        End Sub

        Public ReadOnly Property MaterialReference As IObjectReferenceAdapter Implements IMeshSectionAdapter.MaterialReference

        Public ReadOnly Property Positions As IEnumerable(Of FVector) Implements IMeshSectionAdapter.Positions
            Get
                Return _lod.Positions
            End Get
        End Property

        Public ReadOnly Property Normals As IEnumerable(Of FVector) Implements IMeshSectionAdapter.Normals
            Get
                Return _lod.Normals
            End Get
        End Property

        Public ReadOnly Property TriangleIndices As IEnumerable(Of Integer) Implements IMeshSectionAdapter.TriangleIndices
            Get
                Return New ArraySegment(Of Integer)(_lod.Indices, _firstIndex, 3 * _triangleCount)
            End Get
        End Property

        Public ReadOnly Property DiffuseReferenceType As ReferenceType Implements IMeshSectionAdapter.DiffuseReferenceType
            Get
                Return _mesh.GetDiffuseMaterial(MaterialReference).ReferenceType
            End Get
        End Property

        Public ReadOnly Property DiffuseMaterial As ITexture2DAdapter Implements IMeshSectionAdapter.DiffuseMaterial
            Get
                Return _mesh.GetDiffuseMaterial(MaterialReference).Texture
            End Get
        End Property

        Public Function GetUVs(index As Integer) As IEnumerable(Of FMeshUVFloat) Implements IMeshSectionAdapter.GetUVs
            If index < 0 OrElse index >= _lod.UVs.Length Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Return _lod.UVs(index)
        End Function
    End Class
End Namespace
