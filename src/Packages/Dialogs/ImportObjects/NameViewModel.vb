Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

Namespace Packages.Dialogs.ImportObjects
    ''' <summary>
    ''' A name of imported data, mapped to the name of the same text in the target package, or to
    ''' one picked in the name picker.
    ''' </summary>
    Public Class NameViewModel
        Inherits ReferenceViewModelBase

        Private ReadOnly _value As NameEntryExport
        Private _targetIndex As Integer = -1

        Public Sub New(package As IPackageAdapter, value As NameEntryExport, dialogDisplayer As IDialogDisplayer)
            MyBase.New(package, value?.Value, dialogDisplayer)
            _value = value
            SetTarget(package.Names.Names.ToList().FindIndex(Function(x) String.Equals(x, value.Value, StringComparison.OrdinalIgnoreCase)))
        End Sub

        Public Function GetRemapping() As NameEntryRemapping
            Return New NameEntryRemapping(_value.Index, _targetIndex)
        End Function

        ''' <summary>An unresolved name is added to the target package's name table.</summary>
        Public Sub AutoFillIfNull(nameManager As INameManager)
            If Not IsResolved Then SetTarget(nameManager.AddName(SourceValue))
        End Sub

        Protected Overrides Async Function EditCommandExecuteAsync() As Task
            Dim dialog As New SelectNameViewModel(_package.Names.Names, _targetIndex, 0)
            Await _dialogDisplayer.ShowDialogAsync(dialog)
            If Not dialog.IsCancelled AndAlso dialog.SelectedItem IsNot Nothing Then SetTarget(dialog.SelectedItem.Index)
        End Function

        ''' <summary>-1: unresolved.</summary>
        Private Sub SetTarget(index As Integer)
            _targetIndex = index
            SetTargetValue(If(index < 0, Nothing, _package.Names.Names(index)))
        End Sub
    End Class
End Namespace
