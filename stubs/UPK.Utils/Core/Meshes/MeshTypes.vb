' Stands in for the maker's UPK.Utils library.
Namespace Core.Meshes
    ''' <summary>
    ''' A texture coordinate of a mesh vertex, stored as two Single values.
    ''' </summary>
    Public Structure FMeshUVFloat

        Public Sub New(u As Single, v As Single)
            Me.U = u
            Me.V = v
        End Sub

        Public ReadOnly Property U As Single
        Public ReadOnly Property V As Single
    End Structure

    ''' <summary>
    ''' A bone of a skeletal mesh's skeleton. ParentIndex is the index of its parent in the
    ''' skeleton, -1 for the root. ToString gives the name.
    ''' </summary>
    Public NotInheritable Class FMeshBone

        Public Sub New(name As String, position As FVector, parentIndex As Integer)
            If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
            Me.Name = name
            Me.Position = position
            Me.ParentIndex = parentIndex
        End Sub

        Public ReadOnly Property Name As String
        ''' <summary>The position relative to the parent bone.</summary>
        Public ReadOnly Property Position As FVector
        Public ReadOnly Property ParentIndex As Integer

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>How a LOD stores its vertex positions: the stand-in layout holds three Single values.</summary>
    Public Enum VertexType
        Float
    End Enum

    ''' <summary>How a LOD stores its texture coordinates: the stand-in layout holds two Single values.</summary>
    Public Enum UVType
        Float
    End Enum

    ''' <summary>How a LOD stores its normals: the stand-in layout holds three Single values.</summary>
    Public Enum NormalType
        Float
    End Enum
End Namespace
