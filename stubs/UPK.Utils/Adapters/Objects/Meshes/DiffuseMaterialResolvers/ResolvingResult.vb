' Stands in for the maker's UPK.Utils library.
Imports System.Linq
Imports UPK.Utils.Adapters.Objects.Materials
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
    ''' <summary>
    ''' The diffuse texture found for one material reference of a mesh.
    ''' </summary>
    Public NotInheritable Class ResolvingResult

        Friend Sub New(materialReference As IObjectReferenceAdapter, referenceType As ReferenceType, texture As ITexture2DAdapter)
            Me.MaterialReference = materialReference
            Me.ReferenceType = referenceType
            Me.Texture = texture
        End Sub

        Public ReadOnly Property MaterialReference As IObjectReferenceAdapter
        Public ReadOnly Property ReferenceType As ReferenceType
        ''' <summary>Nothing unless ReferenceType is Local.</summary>
        Public ReadOnly Property Texture As ITexture2DAdapter

        ''' <summary>
        ''' Follows a material reference to the first texture its material (or material instance)
        ''' references, which is taken as the diffuse texture. An import on the way is External.
        ''' </summary>
        Friend Shared Function Resolve(package As IPackageAdapter, materialReference As IObjectReferenceAdapter) As ResolvingResult
            If materialReference.IsNull Then Return New ResolvingResult(materialReference, ReferenceType.NotDefine, Nothing)
            If materialReference.Value.Index < 0 Then Return New ResolvingResult(materialReference, ReferenceType.External, Nothing)

            Dim material = package.GetObject(package.ObjectExports(materialReference.Value.Index - 1))
            Dim textureReferences = If(TryCast(material, IMaterialAdapter)?.GetTextureReferences(),
                                       TryCast(material, IMaterialInstanceConstantAdapter)?.GetTextureReferences())
            Dim textureReference = textureReferences?.FirstOrDefault(Function(x) Not x.IsNull)
            If textureReference Is Nothing Then Return New ResolvingResult(materialReference, ReferenceType.NotDefine, Nothing)
            If textureReference.Value.Index < 0 Then Return New ResolvingResult(materialReference, ReferenceType.External, Nothing)
            Dim diffuse = TryCast(package.GetObject(package.ObjectExports(textureReference.Value.Index - 1)), ITexture2DAdapter)
            Return New ResolvingResult(materialReference, If(diffuse Is Nothing, ReferenceType.NotDefine, ReferenceType.Local), diffuse)
        End Function

    End Class
End Namespace
