' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic

Namespace Adapters.Objects.Meshes
    ''' <summary>
    ''' A mesh object. The stand-in reads no meshes yet (PackageAdapter.GetStaticMeshes and
    ''' GetSkeletalMeshes throw).
    ''' </summary>
    Public Interface IMeshAdapter
        Inherits IObjectAdapter

        Function GetLODs() As IEnumerable(Of IMeshLODAdapter)
    End Interface

    ''' <summary>One level of detail of a mesh. Its members come with the meshes.</summary>
    Public Interface IMeshLODAdapter
    End Interface

    Public Interface IStaticMeshAdapter
        Inherits IMeshAdapter
    End Interface

    Public Interface ISkeletalMeshAdapter
        Inherits IMeshAdapter
    End Interface
End Namespace
