' Base view model for an array property whose elements are TItem values. It wraps each element in
' an item view model that the subclass builds, and rolls the items' IsDirty and SizeDiff changes
' up into its own values. Items are created once, in adapter order, and each receives its index
' and the property's tag name and type. DoSave saves every item and then has the adapter recompute
' its size with the package profile. OnDispose detaches the item handlers and disposes the items.
Imports UPK.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects
    Public MustInherit Class ArrayPropertyViewModelBase(Of TItem As FileDataBase)
        Inherits PropertyViewModelBase(Of FObjectArrayPropertyAdapterBase(Of TItem))

        Public Sub New(value As FObjectArrayPropertyAdapterBase(Of TItem), dialogService As IPackageDialogService)
            MyBase.New(value)

            ' The check runs after MyBase.New, so the base constructor receives the value before a
            ' null is rejected with ArgumentNullException.
            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value))
            End If

            _Count = value.Count

            Dim items As New List(Of ArrayItemViewModelBase)
            For index = 0 To value.Items.Count - 1
                Dim item = value.Items(index)
                ' CreateItemViewModel is overridable and runs inside this base constructor, so
                ' fields that a subclass assigns in its own constructor body are not yet set when
                ' it is called.
                Dim itemViewModel = CreateItemViewModel(value, item, TagName, index, TagType, dialogService)
                ' The subscription lets item edits update this property's IsDirty and SizeDiff;
                ' OnDispose removes the same handler.
                AddHandler itemViewModel.PropertyChanged, AddressOf OnItemPropertyChanged
                items.Add(itemViewModel)
            Next

            _Items = items.ToArray()
        End Sub

        Protected MustOverride Function CreateItemViewModel(prop As FObjectArrayPropertyAdapterBase(Of TItem), item As TItem, tagName As String, index As Integer, tagType As String, dialogService As IPackageDialogService) As ArrayItemViewModelBase

        Private ReadOnly _Count As Integer
        Public ReadOnly Property Count As Integer
            Get
                Return _Count
            End Get
        End Property

        Private ReadOnly _Items As IEnumerable(Of ArrayItemViewModelBase)
        Public ReadOnly Property Items As IEnumerable(Of ArrayItemViewModelBase)
            Get
                Return _Items
            End Get
        End Property

        Public Overrides ReadOnly Property ShowName As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub DoSave()
            If Items IsNot Nothing Then
                Items.ToList().ForEach(Sub(x) x.Save())
                ' The size is recomputed only after all items have saved, so it reflects every
                ' element change.
                _value.UpdateSize(_value.Package.Profile)
            End If
        End Sub

        Protected Overrides Sub OnDispose()
            If Items IsNot Nothing Then
                Items.ToList().ForEach(Sub(x)
                                           RemoveHandler x.PropertyChanged, AddressOf OnItemPropertyChanged
                                           x.Dispose()
                                       End Sub)
            End If

            MyBase.OnDispose()
        End Sub

        Private Sub OnItemPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            Select Case e.PropertyName
                Case NameOf(ArrayItemViewModelBase.IsDirty)
                    ' Recomputed over all items instead of copied from the sender, so one item
                    ' turning clean leaves the array dirty while any other item is still dirty.
                    IsDirty = Items.Any(Function(x) x.IsDirty)
                Case NameOf(ArrayItemViewModelBase.SizeDiff)
                    ' Example: item SizeDiff values of 4, -2 and 0 give an array SizeDiff of 2.
                    SizeDiff = Items.Sum(Function(x) x.SizeDiff)
            End Select

        End Sub
    End Class
End Namespace
