' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.Linq
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Properties.Arrays

Namespace Adapters.Objects.Materials
    ''' <summary>
    ''' A Material, read from its properties: the object references of its Expressions array, and
    ''' those of its ReferencedTextures array.
    ''' </summary>
    Friend NotInheritable Class MaterialAdapter
        Inherits ObjectAdapter
        Implements IMaterialAdapter

        Public Sub New(exportObject As IObjectExportAdapter)
            MyBase.New(exportObject)
        End Sub

        Public Function GetObjectReferenceMap() As IEnumerable(Of IObjectReferenceAdapter) Implements IMaterialAdapter.GetObjectReferenceMap
            Return GetArrayItems(Of ObjectReference)("Expressions").Select(Function(x) x.Adapter).ToList()
        End Function

        Public Function GetTextureReferences() As IEnumerable(Of IObjectReferenceAdapter) Implements IMaterialAdapter.GetTextureReferences
            Return GetArrayItems(Of ObjectReference)("ReferencedTextures").Select(Function(x) x.Adapter).ToList()
        End Function
    End Class

    ''' <summary>
    ''' A MaterialInstanceConstant, read from its properties: the items of its ScalarParameterValues,
    ''' VectorParameterValues and TextureParameterValues arrays, each with a ParameterName, and for
    ''' textures an object reference ParameterValue.
    ''' </summary>
    Friend NotInheritable Class MaterialInstanceConstantAdapter
        Inherits ObjectAdapter
        Implements IMaterialInstanceConstantAdapter

        Public Sub New(exportObject As IObjectExportAdapter)
            MyBase.New(exportObject)
        End Sub

        Public Function GetTextureReferences() As IEnumerable(Of IObjectReferenceAdapter) Implements IMaterialInstanceConstantAdapter.GetTextureReferences
            Return GetParameterValues(Of IObjectReferenceAdapter)("TextureParameterValues", "ParameterValue")
        End Function

        Public Function GetNameAdapters() As IEnumerable(Of INameAdapter) Implements IMaterialInstanceConstantAdapter.GetNameAdapters
            Return GetParameterValues(Of INameAdapter)("ParameterValues", "ParameterName")
        End Function

        Private Function GetParameterValues(Of T)(arrayNameEnd As String, propertyName As String) As IEnumerable(Of T)
            Return GetArrayItems(Of ObjectItem)(arrayNameEnd).
                SelectMany(Function(x) x.Properties.Values.OfType(Of FObjectPropertyAdapter(Of T))).
                Where(Function(x) String.Equals(x.Name, propertyName, StringComparison.OrdinalIgnoreCase)).
                Select(Function(x) x.Value).ToList()
        End Function
    End Class
End Namespace
