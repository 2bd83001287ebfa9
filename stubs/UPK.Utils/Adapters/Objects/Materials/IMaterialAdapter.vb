' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic

Namespace Adapters.Objects.Materials
    ''' <summary>
    ''' A Material object (see MaterialAdapter for what the stand-in reads).
    ''' </summary>
    Public Interface IMaterialAdapter
        Inherits IObjectAdapter

        Function GetObjectReferenceMap() As IEnumerable(Of IObjectReferenceAdapter)
        Function GetTextureReferences() As IEnumerable(Of IObjectReferenceAdapter)
    End Interface
End Namespace
