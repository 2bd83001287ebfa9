Imports System.Windows.Input
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Properties.Arrays

Namespace Packages.Objects.Properties.Arrays
    ''' <summary>
    ''' Property row of an array: its Content holds one row per item, each with its own editor.
    ''' ShowDetailCommand shows the array in a dialog of its own.
    ''' </summary>
    Public MustInherit Class ArrayPropertyViewModel
        Inherits EditablePropertyViewModel

        Private ReadOnly _propertyDisplayer As IDialogDisplayer

        Protected Sub New(value As FObjectPropertyAdapterBase, parent As IPropertyInfo, items As ItemsViewModel, isStructure As Boolean, propertyDisplayer As IDialogDisplayer)
            MyBase.New(value, parent, items)
            _IsStructure = isStructure
            _propertyDisplayer = propertyDisplayer
            _ShowDetailCommand = New AsyncRelayCommand(Function() _propertyDisplayer.ShowDialogAsync(New ArrayPropertyDetailViewModel(Me)))
        End Sub

        Public ReadOnly Property Items As IEnumerable(Of NamedEditableValueViewModel)
            Get
                Return DirectCast(Content, ItemsViewModel).Properties.Cast(Of NamedEditableValueViewModel)()
            End Get
        End Property

        ''' <summary>
        ''' True when each item is a list of properties.
        ''' </summary>
        Public ReadOnly Property IsStructure As Boolean

        ''' <summary>
        ''' The rows of all the items, each item's editor expanded.
        ''' </summary>
        Public ReadOnly Property ExpandedRowCount As Integer
            Get
                Return Content.RowCount
            End Get
        End Property

        Public ReadOnly Property ShowDetailCommand As ICommand

        Public Overrides ReadOnly Property TagType As String
            Get
                Return $"{MyBase.TagType}[{Items.Count()}]"
            End Get
        End Property

        ''' <summary>
        ''' The items of an array; saving them then runs the save action, which writes the array's
        ''' value again.
        ''' </summary>
        Protected Class ItemsViewModel
            Inherits EditableObjectDataCollectionViewModelBase

            Private ReadOnly _saveAction As Action

            Public Sub New(items As IEnumerable(Of EditableObjectDataViewModelBase), saveAction As Action)
                _properties.AddRange(items)
                _saveAction = saveAction
                InitProperties()
            End Sub

            Public Overrides ReadOnly Property DataType As String
                Get
                    Return "Array"
                End Get
            End Property

            Protected Overrides Sub OnSave()
                MyBase.OnSave()
                _saveAction.Invoke()
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Array property row whose items are T. Each item gets the editor createItem makes, with its
    ''' own path ("Name[index]").
    ''' </summary>
    Public Class ArrayPropertyViewModel(Of T As FileDataBase)
        Inherits ArrayPropertyViewModel

        Public Sub New(adapter As FObjectArrayPropertyAdapterBase(Of T),
                       parent As IPropertyInfo,
                       createItem As Func(Of T, IPropertyInfo, EditableObjectDataViewModelBase),
                       propertyDisplayer As IDialogDisplayer)
            MyBase.New(adapter, parent, CreateItems(adapter, parent, createItem), GetType(T) Is GetType(ObjectItem), propertyDisplayer)
        End Sub

        Private Shared Function CreateItems(adapter As FObjectArrayPropertyAdapterBase(Of T), parent As IPropertyInfo, createItem As Func(Of T, IPropertyInfo, EditableObjectDataViewModelBase)) As ItemsViewModel
            If adapter Is Nothing Then Throw New ArgumentNullException(NameOf(adapter))
            If createItem Is Nothing Then Throw New ArgumentNullException(NameOf(createItem))

            Dim rows = adapter.Items.Select(Function(item, i) New IndexedEditableValueViewModel($"[{i}]", i, adapter.Count, createItem(item, New PropertyInfo($"{adapter.Name}[{i}]", adapter.TagType, parent))))
            ' The items are saved before the array writes them again.
            Return New ItemsViewModel(rows.ToList(), Sub() adapter.UpdateSize(adapter.Package.Profile))
        End Function
    End Class
End Namespace
