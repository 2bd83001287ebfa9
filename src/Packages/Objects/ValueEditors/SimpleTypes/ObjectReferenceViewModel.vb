' Edits an object reference stored as an integer index, in which zero is treated as null. The
' constructor reads the index and display text from the adapter and keeps the adapter for saving.
' The edit command opens a reference picker, filtered by the type filter string. Once a selection
' is confirmed, the new index, its text from the package and the null flag are stored. Saving
' writes the index back through the kept adapter rather than through a callback.
Imports System.Threading.Tasks
Imports System.Windows.Input
Imports UPK.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.SimpleTypes
    Public Class ObjectReferenceViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _typeFilter As String
        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _dialogService As IPackageDialogService
        Private ReadOnly _value As IObjectReferenceAdapter
        Private _reference As Integer

        ''' <summary>
        ''' Initializes a new instance of the ObjectReferenceViewModel class.
        ''' </summary>
        ''' <param name="value">The initial value of the object reference.</param>
        ''' <param name="typeFilter">The type filter for object references.</param>
        ''' <param name="package">The package containing the object.</param>
        ''' <param name="dialogService">The dialog service for the viewmodel.</param>
        Public Sub New(value As IObjectReferenceAdapter, typeFilter As String, package As IPackageAdapter, dialogService As IPackageDialogService)
            _value = value
            _typeFilter = typeFilter
            _package = package
            _dialogService = dialogService
            _reference = value.Value.Index
            ' An index of 0 means no object is referenced, and IsNull is derived from exactly
            ' that.
            _IsNull = _reference = 0
            ValueString = value.ToString
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Object reference"
            End Get
        End Property

        Public ReadOnly Property EditCommand As ICommand = New AsyncRelayCommand(AddressOf SelectObjectReferenceCommandExecuteAsync)
        Private Async Function SelectObjectReferenceCommandExecuteAsync() As Task
            Dim selectObjectReference = _dialogService.CreateSelectObjectReferenceViewModel(_reference, _typeFilter)
            Await _dialogService.ShowDialogAsync(selectObjectReference)
            ' Only cancellation is checked, so any returned index is accepted, including 0.
            If Not selectObjectReference.IsCancelled Then
                _reference = selectObjectReference.Value
                _ValueString = _package.GetObjectReferenceString(selectObjectReference.Value)
                ' If the package returns no text for the index, the index is shown instead. For
                ' example, 42 gives "Invalid object reference 42".
                If String.IsNullOrEmpty(_ValueString) Then
                    _ValueString = $"Invalid object reference {selectObjectReference.Value}"
                End If
                _IsNull = selectObjectReference.Value = 0

                ' Both properties were set through their backing fields, so each needs its own
                ' change event to reach the view.
                OnPropertyChanged("IsNull")
                OnPropertyChanged("ValueString")
                IsDirty = True
            End If
        End Function

        Public ReadOnly Property ValueString As String

        Public ReadOnly Property IsNull As Boolean

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Sub OnSave()
            ' Only the index is written back; the display text and IsNull exist only for the view.
            _value.Update(_reference)
        End Sub

    End Class
End Namespace
