Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

Namespace Packages.Dialogs.ImportObjects
    ''' <summary>
    ''' An object of imported data, mapped to the object of the same path name in the target
    ''' package (else of its name under the target object's group), or to one picked in the object
    ''' picker.
    ''' </summary>
    Public Class ObjectReferenceViewModel
        Inherits ReferenceViewModelBase

        Private ReadOnly _value As ObjectReferenceEntryExport
        ''' <summary>
        ''' A reference index: positive for an export, negative for an import. It stays 0 when no
        ''' match is found or nothing is picked.
        ''' </summary>
        Private _target As Integer

        Public Sub New(package As IPackageAdapter, value As ObjectReferenceEntryExport, parentPackageName As String, dialogDisplayer As IDialogDisplayer)
            MyBase.New(package, value?.Name, dialogDisplayer)
            _value = value

            Dim names As New List(Of String) From {value.Name}
            ' If value.Name is "A.B.C" and parentPackageName is "P", the candidates are "A.B.C"
            ' and then "P.C".
            If parentPackageName IsNot Nothing Then names.Add($"{parentPackageName}.{value.Name.Split("."c).Last()}")
            ' Exports 1..N come before imports -1..-M, so an export wins over an import with the
            ' same path.
            Dim indexes = Enumerable.Range(1, package.ObjectExports.Count).Concat(Enumerable.Range(1, package.ObjectImports.Count).Select(Function(x) -x))
            ' The first candidate with any match wins, and the comparison ignores case.
            ' FirstOrDefault yields 0 when a name has no match, and 0 is skipped.
            Dim index = names.Select(Function(name) indexes.FirstOrDefault(Function(x) String.Equals(package.GetObjectReferenceString(x), name, StringComparison.OrdinalIgnoreCase))).FirstOrDefault(Function(x) x <> 0)
            ' Without a match SetTarget is not called, so TargetValue stays Nothing and the entry
            ' is unresolved.
            If index <> 0 Then SetTarget(index)
        End Sub

        Public Function GetRemapping() As ObjectReferenceEntryRemapping
            ' Maps the source index to _target, which is 0 while unresolved.
            Return New ObjectReferenceEntryRemapping(_value.Index, _target)
        End Function

        Protected Overrides Async Function EditCommandExecuteAsync() As Task
            ' The picker opens on the current target and is limited to the entry's class name.
            Dim dialog As New SelectObjectReferenceViewModel(_package, _target, _value.ClassName)
            Await _dialogDisplayer.ShowDialogAsync(dialog)
            ' Any result not cancelled is taken as the new target.
            If Not dialog.IsCancelled Then SetTarget(dialog.Value)
        End Function

        Private Sub SetTarget(index As Integer)
            _target = index
            SetTargetValue(_package.GetObjectReferenceString(index))
        End Sub
    End Class

    ''' <summary>
    ''' The objects imported data references.
    ''' </summary>
    Public Class ObjectReferenceCollectionViewModel
        Inherits ReferenceCollectionViewModelBase(Of ObjectReferenceEntryExport, ObjectReferenceViewModel)

        Public Sub New(package As IPackageAdapter, objectReferences As IEnumerable(Of ObjectReferenceEntryExport), parentPackageName As String, dialogDisplayer As IDialogDisplayer)
            MyBase.New(package, objectReferences, parentPackageName, dialogDisplayer)
        End Sub

        Public Function GetRemappings() As IEnumerable(Of ObjectReferenceEntryRemapping)
            Return Items.Select(Function(x) x.GetRemapping()).ToArray()
        End Function

        Protected Overrides Function CreateItemViewModel(package As IPackageAdapter, value As ObjectReferenceEntryExport, parentPackageName As String, dialogDisplayer As IDialogDisplayer) As ObjectReferenceViewModel
            Return New ObjectReferenceViewModel(package, value, parentPackageName, dialogDisplayer)
        End Function

    End Class
End Namespace
