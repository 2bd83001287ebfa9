' Builds one child view model per entry of the adapter's Value.Values through PropertyFactory and
' keeps them in a private list. The parent subscribes to each child's PropertyChanged, so its own
' IsDirty and SizeDiff are recomputed from all children. DoSave saves every child and then calls
' UpdateSize, and disposal detaches each handler before disposing the child.
Imports UPK.Explorer.UI.Common.ViewModels
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects
  Public Class ObjectPropertyViewModel
    Inherits PropertyViewModelBase(Of FObjectObjectPropertyAdapter)

    Private ReadOnly _properties As New List(Of PropertyViewModelBase)

    Public Sub New(value As FObjectObjectPropertyAdapter, dialogService As IPackageDialogService)
      MyBase.New(value)

      For Each prop In value.Value.Values
        Dim loopProp = PropertyFactory.Create(prop, dialogService)
        AddHandler loopProp.PropertyChanged, AddressOf OnPropPropertyChanged
        _properties.Add(loopProp)
      Next
    End Sub

    Public ReadOnly Property Properties As IEnumerable(Of PropertyViewModelBase)
      Get
        Return _properties
      End Get
    End Property

    Public Overrides Sub DoSave()
      _properties.ToList.ForEach(Sub(x) x.Save())

      _value.UpdateSize(_value.Package.Profile)
    End Sub


    Protected Overrides Sub OnDispose()
      For Each prop In _properties
        RemoveHandler prop.PropertyChanged, AddressOf OnPropPropertyChanged
        prop.Dispose()
      Next

      MyBase.OnDispose()
    End Sub

    Private Sub OnPropPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
      If e.PropertyName = "IsDirty" Then
        ' Recomputed over all children rather than taken from the sender, so a child that turns
        ' clean cannot clear the flag while a sibling is still dirty.
        IsDirty = _properties.Any(Function(x) x.IsDirty)
      ElseIf e.PropertyName = "SizeDiff" Then
        ' Example: children with SizeDiff 4, -2 and 0 give the parent a SizeDiff of 2.
        SizeDiff = _properties.Sum(Function(x) x.SizeDiff)
      End If
    End Sub
  End Class
End Namespace
