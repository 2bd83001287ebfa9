' Exposes a skeletal mesh's origin and rotation as editable rows, adding each only when the mesh
' supplies a value.
Imports UPK.Explorer.Packages.Objects.ValueEditors.Structures
Imports UPK.Utils.Adapters.Objects.Meshes

Namespace Packages.Objects.Meshes
Public Class SkeletalMeshDataViewModel
  Inherits EditableObjectDataCollectionViewModelBase

  ''' <summary>
  ''' A null mesh throws on the first property access; origin is added before rotation, and both
  ''' come before InitProperties.
  ''' </summary>
  Sub New(mesh As ISkeletalMeshAdapter)
    If mesh.MeshOrigin IsNot Nothing Then
      _properties.Add(
        New NamedEditableValueViewModel("Mesh origin", New VectorViewModel(mesh.MeshOrigin), True)
      )
    End If

    If mesh.MeshRotation IsNot Nothing Then
      _properties.Add(
        New NamedEditableValueViewModel("Mesh rotation", New RotatorViewModel(mesh.MeshRotation), True)
      )
    End If

    InitProperties()
  End Sub

  Public Overrides ReadOnly Property DataType As String
    Get
      Return "SkeletalMesh data"
    End Get
  End Property
End Class
End Namespace
