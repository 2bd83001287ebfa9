' Array view model for ObjectItem elements. Each element becomes an ObjectItemViewModel that
' receives the dialog service, while loading, change roll-up and saving stay in the base class.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Properties.Arrays

Namespace Packages.Objects
    Public Class ObjectArrayPropertyViewModel
        Inherits ArrayPropertyViewModelBase(Of ObjectItem)

        Public Sub New(value As FObjectArrayPropertyAdapterBase(Of ObjectItem), dialogService As IPackageDialogService)
            MyBase.New(value, dialogService)
        End Sub

        Protected Overrides Function CreateItemViewModel(value As FObjectArrayPropertyAdapterBase(Of ObjectItem), item As ObjectItem, tagName As String, index As Integer, tagType As String, dialogService As IPackageDialogService) As ArrayItemViewModelBase
            Return New ObjectItemViewModel(item, tagName, index, tagType, dialogService)
        End Function
    End Class
End Namespace
