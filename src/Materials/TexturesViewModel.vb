Imports UPK.Utils.Adapters.Objects.Materials

Namespace Materials
    ''' <summary>
    ''' The textures tab of a material: the textures it references, by name.
    ''' </summary>
    Public Class TexturesViewModel
        Inherits ItemListViewModelBase

        Public Sub New(material As IMaterialAdapter)
            MyBase.New(material?.GetTextureReferences())
        End Sub
    End Class
End Namespace
