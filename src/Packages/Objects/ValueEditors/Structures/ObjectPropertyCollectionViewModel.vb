' Builds one editor row for each property in a property collection. Each editor is created through
' PropertyFactory with the shared parent, dialog service and displayer, then wrapped with its
' name, position and total count. Saving runs the base save first and then the optional callback
' supplied by the owner.
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.ValueEditors.Structures
    Public Class ObjectPropertyCollectionViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Private ReadOnly _saveAction As Action

        Public Sub New(value As ObjectPropertyCollection, parent As Properties.IPropertyInfo, saveAction As Action, dialogService As IPackageDialogService, propertyDisplayer As IDialogDisplayer)
            Dim count As Integer = value.Values.Count
            For i = 0 To count - 1
                ' Fetched by position, so the same index i is passed to the row wrapper.
                Dim prop As FObjectPropertyAdapterBase = value.Values.ElementAtOrDefault(i)
                Dim vm As Properties.PropertyViewModelBase = UPK.Explorer.Packages.Objects.Properties.PropertyFactory.Create(prop, parent, dialogService, propertyDisplayer)
                _properties.Add(New IndexedEditableValueViewModel(prop.Name, i, count, vm, vm.ShowName))
            Next
            _saveAction = saveAction
            InitProperties()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Object"
            End Get
        End Property

        Protected Overrides Sub OnSave()
            MyBase.OnSave()
            _saveAction?.Invoke()
        End Sub
    End Class
End Namespace
