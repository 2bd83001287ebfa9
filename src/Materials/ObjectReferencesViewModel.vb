Imports UPK.Utils.Adapters.Objects.Materials

Namespace Materials
    ''' <summary>
    ''' The expressions tab of a material: the objects of its object reference map, by name.
    ''' </summary>
    Public Class ObjectReferencesViewModel
        Inherits ItemListViewModelBase

        Public Sub New(material As IMaterialAdapter)
            MyBase.New(material?.GetObjectReferenceMap())
        End Sub
    End Class
End Namespace
