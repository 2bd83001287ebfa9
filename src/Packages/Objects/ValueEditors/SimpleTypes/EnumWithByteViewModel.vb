' Edits an enum value stored as a byte and, when an enum type name is present, lets the user pick
' a different type name. A null enumType fixes _hasEnumType at False for the model's lifetime,
' which disables the type command and skips the type save. The type choice goes through a
' name-selection dialog from the dialog service, and a confirmed choice updates the stored index,
' suffix and display text. OnSave writes the type name first, if there is one, and then the byte.
Imports System.Windows.Input
Imports UPK.Presentation
Imports UPK.Utils.Core
Imports UPK.Utils.Adapters


Namespace Packages.Objects.ValueEditors.SimpleTypes
Public Class EnumWithByteViewModel
    Inherits EditableObjectDataViewModelBase

    Private ReadOnly _dialogService As IPackageDialogService

    Private ReadOnly _enumTypeSaveAction As Action(Of UNameIndex)
    Private ReadOnly _hasEnumType As Boolean
    Private ReadOnly _saveValueAction As Action(Of Byte)
    Private _typeNameIndex, _typeSuffix As Integer
    Private _byteValue As Byte
    Private _EditTypeCommand As ICommand

    Public Sub New(ByVal enumType As INameAdapter,
                   ByVal tagType As String,
                   ByVal value As Byte,
                   ByVal enumTypeSaveAction As Action(Of UNameIndex),
                   ByVal saveValueAction As Action(Of Byte),
                   ByVal dialogService As IPackageDialogService)
        _dialogService = dialogService
        ' In this case the type fields stay at 0 and the type save action stays Nothing, so every
        ' later use of them is guarded by _hasEnumType.
        If enumType Is Nothing Then
            _hasEnumType = False
        Else
            ' The name reference is kept as separate index and suffix integers, which OnSave
            ' rebuilds into a UNameIndex.
            _typeNameIndex = enumType.NameIndex.NameIndex
            _typeSuffix = enumType.NameIndex.Suffix
            _enumTypeSaveAction = enumTypeSaveAction
            _hasEnumType = True
        End If
        ' The display text starts as the caller's tag type and is replaced by the dialog preview
        ' after a new type is chosen.
        _TypeString = tagType
        _byteValue = value
        _saveValueAction = saveValueAction
        ' CanExecute depends only on the read-only _hasEnumType, so the command is enabled or
        ' disabled once for the model's lifetime.
        _EditTypeCommand = New AsyncRelayCommand(AddressOf SelectTypeNameCommandExecuteAsync, AddressOf SelectTypeNameCanExecute)
    End Sub

    Public ReadOnly Property EditTypeCommand As ICommand
        Get
            Return _EditTypeCommand
        End Get
    End Property

    Public ReadOnly Property TypeString As String

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return 1
        End Get
    End Property
    Public Overrides ReadOnly Property DataType As String
        Get
            Return "Enum stored as byte"
        End Get
    End Property

    Public Property ByteValue As Byte
        Get
            Return _byteValue
        End Get
        Set(value As Byte)
            ' If the value is unchanged, the setter returns without marking the model dirty.
            If value = _byteValue Then Return
            _byteValue = value
            IsDirty = True
            OnPropertyChanged(NameOf(ByteValue))
        End Set
    End Property

    Protected Overrides Sub OnSave()
        ' The type is written before the byte value.
        If _hasEnumType Then
            _enumTypeSaveAction.Invoke(New UNameIndex With {
                .NameIndex = _typeNameIndex,
                .Suffix = _typeSuffix
            })
        End If
        _saveValueAction.Invoke(_byteValue)
    End Sub

    Private Function SelectTypeNameCanExecute() As Boolean
        Return _hasEnumType
    End Function

    Private Async Function SelectTypeNameCommandExecuteAsync() As Task
        ' The dialog starts from the current index and suffix.
        Dim dialogModel = _dialogService.CreateSelectNameViewModel(_typeNameIndex, _typeSuffix)
        Await _dialogService.ShowDialogAsync(dialogModel)
        ' A cancelled dialog or a missing selection leaves the type, its text and the dirty flag
        ' unchanged.
        If dialogModel.IsCancelled OrElse dialogModel.SelectedItem Is Nothing Then
            'Do nothing
            Return
        ElseIf Not dialogModel.SelectedItem Is Nothing Then
            _typeNameIndex = dialogModel.SelectedItem.Index
            _typeSuffix = dialogModel.Suffix
            ' TypeString is a read-only auto property, so it is set through its backing field and
            ' the change is announced manually.
            _TypeString = dialogModel.Preview
            OnPropertyChanged(NameOf(TypeString))
            ' Changing the type marks the model dirty even if the byte is unchanged, so the next
            ' save writes the new type.
            IsDirty = True
        End If
    End Function

End Class
End Namespace
