' Lists the name entries of an import, one NameViewModel per entry, so the import dialog can
' resolve them. The base class receives the entries, and this class supplies the per-item view
' model, the sort order and the remapping list. It also offers a command that asks each item to
' fill itself from the package's name manager.
Imports System.Windows.Input
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

Namespace Packages.Dialogs.ImportObjects

    Public Class NameCollectionViewModel
        Inherits ReferenceCollectionViewModelBase(Of NameEntryExport, NameViewModel)

        Public Sub New(package As IPackageAdapter,
                       names As IEnumerable(Of NameEntryExport),
                       parentPackageName As String,
                       dialogDisplayer As IDialogDisplayer,
                       packageDialogService As IPackageDialogService)
            MyBase.New(package, names, parentPackageName, dialogDisplayer)
            _nameManager = packageDialogService.NameManager
            ' The auto-fill command is enabled only while at least one item is unresolved.
            _AutoFillNullCommand = New RelayCommand(AddressOf AutoFillNullCommandExecute, AddressOf AutoFillNullCommandCanExecute)
        End Sub

        Private ReadOnly _AutoFillNullCommand As ICommand
        Public ReadOnly Property AutoFillNullCommand As ICommand
            Get
                Return _AutoFillNullCommand
            End Get
        End Property

        Protected Overrides Function CreateItemViewModel(package As IPackageAdapter,
                                                         value As NameEntryExport,
                                                         parentPackageName As String,
                                                         dialogDisplayer As IDialogDisplayer) As NameViewModel
            ' parentPackageName is not passed on; a name item is built only from the package, its
            ' entry and the displayer.
            Return New NameViewModel(package, value, dialogDisplayer)
        End Function

        Protected Overrides Function SortItems(items As IEnumerable(Of NameViewModel)) As IEnumerable(Of NameViewModel)
            ' Items are ordered by source value, and ToArray fixes that order once instead of
            ' re-sorting on each enumeration.
            Return items.OrderBy(Function(x) x.SourceValue).ToArray
        End Function

        Public Function GetRemappings() As IEnumerable(Of NameEntryRemapping)
            ' One remapping per item in item order, collected into an array at call time.
            Return Items.Select(Function(x) x.GetRemapping()).ToArray
        End Function

        Private ReadOnly _nameManager As INameManager

        Private Function AutoFillNullCommandCanExecute() As Boolean
            Return Items.Any(Function(x) x.IsResolved = False)
        End Function

        Private Sub AutoFillNullCommandExecute()
            ' ToList takes a snapshot of Items, and every item, resolved or not, is passed the
            ' name manager; AutoFillIfNull decides whether it changes.
            Items.ToList.ForEach(Sub(x) x.AutoFillIfNull(_nameManager))
        End Sub
    End Class
End Namespace
