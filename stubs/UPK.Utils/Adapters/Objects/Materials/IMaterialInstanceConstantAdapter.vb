' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic

Namespace Adapters.Objects.Materials
    ''' <summary>
    ''' A MaterialInstanceConstant object (see MaterialInstanceConstantAdapter for what the
    ''' stand-in reads).
    ''' </summary>
    Public Interface IMaterialInstanceConstantAdapter
        Inherits IObjectAdapter

        Function GetTextureReferences() As IEnumerable(Of IObjectReferenceAdapter)
        Function GetNameAdapters() As IEnumerable(Of INameAdapter)
    End Interface
End Namespace
