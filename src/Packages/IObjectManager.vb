Imports UPK.Utils.Adapters.Objects

Namespace Packages
    ''' <summary>
    ''' Adds the object of a new export to a package and its object list, and removes it again.
    ''' </summary>
    Public Interface IObjectManager
        Sub AddObject(value As IObjectAdapter)
        Sub RemoveObject(value As IObjectAdapter)
    End Interface
End Namespace
