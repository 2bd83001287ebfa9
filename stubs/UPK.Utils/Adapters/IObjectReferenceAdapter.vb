' Stands in for the maker's UPK.Utils library.
Namespace Adapters
    ''' <summary>
    ''' A reference to an object, held in an object's data. Its members come with the objects that
    ''' hold references (materials).
    ''' </summary>
    Public Interface IObjectReferenceAdapter
    End Interface

    ''' <summary>
    ''' A name held in an object's data. Its members come with the objects that hold names.
    ''' </summary>
    Public Interface INameAdapter
    End Interface
End Namespace
