' Array view model for a fixed-size array adapter with ByteArray elements. Each element becomes a
' FixedSizeItemViewModel, which can resolve object references through the property's package.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Properties.Arrays

Namespace Packages.Objects
    Public Class FixedSizeArrayPropertyViewModel
        Inherits ArrayPropertyViewModelBase(Of ByteArray)

        Public Sub New(value As FObjectFixedSizeArrayPropertyAdapter(Of ByteArray))
            ' No dialog service is passed, because the fixed-size items built below take none.
            MyBase.New(value, Nothing)
        End Sub

        Protected Overrides Function CreateItemViewModel(prop As FObjectArrayPropertyAdapterBase(Of ByteArray), item As ByteArray, tagName As String, index As Integer, tagType As String, dialogService As IPackageDialogService) As ArrayItemViewModelBase
            Return New FixedSizeItemViewModel(prop.Package, item, tagName, index, tagType)
        End Function
    End Class
End Namespace
