Imports UPK.Utils.Adapters.Objects.Materials

Namespace MaterialInstanceConstants
    ''' <summary>
    ''' The names tab of a material instance constant: the names of its parameters.
    ''' </summary>
    Public Class NamesViewModel
        Inherits Materials.ItemListViewModelBase

        Public Sub New(materialInstanceConstant As IMaterialInstanceConstantAdapter)
            MyBase.New(materialInstanceConstant?.GetNameAdapters())
        End Sub
    End Class
End Namespace
