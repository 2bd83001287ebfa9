' Edits a single name reference, stored as a name index plus a suffix, in a one-row editor. The
' caller supplies the display text and an update action. The edit command opens the dialog
' service's name picker, seeded with the current pair. A confirmed pick updates the pair and the
' text and sets the dirty flag. Saving sends the pair back through the update action.
Imports System.Threading.Tasks
Imports System.Windows.Input
Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes
Imports UPK.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.SimpleTypes
    Public Class NameViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _dialogService As IPackageDialogService
        Private ReadOnly _updateAction As Action(Of UNameIndex)
        Private _nameIndex As Integer
        Private _suffix As Integer

        ''' <summary>
        ''' Initializes an instance of the NameViewModel class.
        ''' </summary>
        ''' <param name="value">The initial value of the name.</param>
        ''' <param name="updateAction">The action to perform when the value is updated.</param>
        ''' <param name="valueString">The string representation of the value.</param>
        ''' <param name="dialogService">The IPackageDialogService instance used to show dialogs.</param>
        Public Sub New(value As INameAdapter, updateAction As Action(Of UNameIndex), valueString As String, dialogService As IPackageDialogService)
            _dialogService = dialogService
            _updateAction = updateAction
            ' Only the index and suffix are copied, so later edits reach the data solely through
            ' the update action at save time.
            _nameIndex = value.NameIndex.NameIndex
            _suffix = value.NameIndex.Suffix
            Me.ValueString = valueString
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Name"
            End Get
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Sub OnSave()
            _updateAction.Invoke(New UNameIndex() With {.NameIndex = _nameIndex, .Suffix = _suffix})
        End Sub

        Public ReadOnly Property EditCommand As ICommand = New AsyncRelayCommand(AddressOf SelectNameCommandExecuteAsync)
        Private Async Function SelectNameCommandExecuteAsync() As Task
            Dim selectNames = _dialogService.CreateSelectNameViewModel(_nameIndex, _suffix)
            Await _dialogService.ShowDialogAsync(selectNames)
            ' Nothing changes if the dialog is cancelled or no item is chosen.
            If Not selectNames.IsCancelled AndAlso selectNames.SelectedItem IsNot Nothing Then

                _nameIndex = selectNames.SelectedItem.Index
                _suffix = selectNames.Suffix
                ' The backing field is written directly, so the ValueString notification on the
                ' next line is what refreshes the view.
                _ValueString = selectNames.Preview
                OnPropertyChanged("ValueString")
                IsDirty = True
            End If
        End Function

        Public ReadOnly Property ValueString As String
    End Class
End Namespace
