' Array view model for ObjectReference elements. The base constructor calls CreateItemViewModel
' once per element, and each element becomes an ObjectReferenceItemViewModel carrying the dialog
' service. All other behavior is inherited.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Properties.Arrays

Namespace Packages.Objects
    Public Class ObjectReferenceArrayPropertyViewModel
        Inherits ArrayPropertyViewModelBase(Of ObjectReference)

        Public Sub New(value As FObjectArrayPropertyAdapterBase(Of ObjectReference), dialogService As IPackageDialogService)
            MyBase.New(value, dialogService)
        End Sub

        Protected Overrides Function CreateItemViewModel(value As FObjectArrayPropertyAdapterBase(Of ObjectReference), item As ObjectReference, tagName As String, index As Integer, tagType As String, dialogService As IPackageDialogService) As ArrayItemViewModelBase
            Return New ObjectReferenceItemViewModel(item, tagName, index, tagType, dialogService)
        End Function
    End Class
End Namespace
