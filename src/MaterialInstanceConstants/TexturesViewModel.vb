Imports UPK.Utils.Adapters.Objects.Materials

Namespace MaterialInstanceConstants
    ''' <summary>
    ''' The textures tab of a material instance constant: the textures its parameters set, by name.
    ''' </summary>
    Public Class TexturesViewModel
        Inherits Materials.ItemListViewModelBase

        Public Sub New(materialInstanceConstant As IMaterialInstanceConstantAdapter)
            MyBase.New(materialInstanceConstant?.GetTextureReferences())
        End Sub
    End Class
End Namespace
