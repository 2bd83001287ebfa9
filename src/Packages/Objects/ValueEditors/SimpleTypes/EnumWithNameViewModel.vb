' Edits two name references together, a type name and a value name, each held as a name index plus
' a numeric suffix. The constructor copies both pairs out of the adapters and shows the caller's
' display strings. Each edit command opens a name picker through the dialog service, seeded with
' the current pair. A confirmed pick replaces that pair and its text and marks the editor dirty.
' On save, both pairs go back through their own save actions.
Imports System.Threading.Tasks
Imports System.Windows.Input
Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes
Imports UPK.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.SimpleTypes
    Public Class EnumWithNameViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _dialogService As IPackageDialogService
        Private ReadOnly _enumTypeSaveAction As Action(Of UNameIndex)
        Private ReadOnly _valueSaveAction As Action(Of UNameIndex)
        Private _typeNameIndex As Integer
        Private _typeSuffix As Integer
        Private _valueNameIndex As Integer
        Private _valueSuffix As Integer
        ''' <summary>
        ''' The display strings come from the caller and are not derived from the indices here. Only
        ''' the index and suffix are read from each adapter, and the adapters themselves are not
        ''' kept.
        ''' </summary>
        Public Sub New(enumType As INameAdapter, enumTypeSaveAction As Action(Of UNameIndex), value As INameAdapter, valueSaveAction As Action(Of UNameIndex), tagType As String, valueString As String, dialogService As IPackageDialogService)
            _dialogService = dialogService
            _enumTypeSaveAction = enumTypeSaveAction
            _valueSaveAction = valueSaveAction
            _typeNameIndex = enumType.NameIndex.NameIndex
            _typeSuffix = enumType.NameIndex.Suffix
            TypeString = tagType
            _valueNameIndex = value.NameIndex.NameIndex
            _valueSuffix = value.NameIndex.Suffix
            Me.ValueString = valueString
        End Sub

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Enum stored as name"
            End Get
        End Property

        Protected Overrides Sub OnSave()
            ' Both actions run on every save, even if only one of the two names was changed. Each
            ' action receives a freshly built UNameIndex.
            _enumTypeSaveAction.Invoke(New UNameIndex() With {.NameIndex = _typeNameIndex, .Suffix = _typeSuffix})
            _valueSaveAction.Invoke(New UNameIndex() With {.NameIndex = _valueNameIndex, .Suffix = _valueSuffix})
        End Sub

        Public ReadOnly Property EditTypeCommand As ICommand = New AsyncRelayCommand(AddressOf SelectTypeNameCommandExecuteAsync)
        Public ReadOnly Property EditValueCommand As ICommand = New AsyncRelayCommand(AddressOf SelectValueNameCommandExecuteAsync)

        Private Async Function SelectTypeNameCommandExecuteAsync() As Task
            Dim selectNames = _dialogService.CreateSelectNameViewModel(_typeNameIndex, _typeSuffix)
            Await _dialogService.ShowDialogAsync(selectNames)
            ' A cancelled dialog or an empty selection leaves index, suffix, text and dirty state
            ' unchanged.
            If Not selectNames.IsCancelled AndAlso selectNames.SelectedItem IsNot Nothing Then

                _typeNameIndex = selectNames.SelectedItem.Index
                _typeSuffix = selectNames.Suffix
                ' The read-only auto-property is written through its backing field, which raises
                ' no notification. The next line raises it by hand; without it, a bound view would
                ' keep showing the old type text.
                _TypeString = selectNames.Preview
                OnPropertyChanged("TypeString")
                IsDirty = True
            End If
        End Function

        Public ReadOnly Property TypeString As String

        Private Async Function SelectValueNameCommandExecuteAsync() As Task
            Dim selectNames = _dialogService.CreateSelectNameViewModel(_valueNameIndex, _valueSuffix)
            Await _dialogService.ShowDialogAsync(selectNames)
            If Not selectNames.IsCancelled AndAlso selectNames.SelectedItem IsNot Nothing Then

                _valueNameIndex = selectNames.SelectedItem.Index
                _valueSuffix = selectNames.Suffix
                ' This is the same backing-field write as for the type. The change event for
                ' ValueString must follow, or the view goes stale.
                _ValueString = selectNames.Preview
                OnPropertyChanged("ValueString")
                IsDirty = True
            End If
        End Function

        Public ReadOnly Property ValueString As String
    End Class
End Namespace
