' Stands in for the maker's UPK.Utils library.
Namespace Adapters
    ''' <summary>
    ''' A reference to an object, held in an object's data. ToString gives the object's path name
    ''' ("None" for no object).
    ''' </summary>
    Public Interface IObjectReferenceAdapter
        ''' <summary>The object index: &gt;0 export index + 1, &lt;0 -(import index + 1), 0 none.</summary>
        ReadOnly Property Index As Integer
        ReadOnly Property IsNull As Boolean
    End Interface

    ''' <summary>
    ''' A name held in an object's data. Its members come with the objects that hold names.
    ''' </summary>
    Public Interface INameAdapter
    End Interface
End Namespace
