Imports UPK.Explorer.Packages.Dialogs
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

Namespace Packages
    ''' <summary>
    ''' Makes the dialogs of a package's editors and shows them, as an IDialogDisplayer; gives the
    ''' managers that change the package's tables and object list.
    ''' </summary>
    Public Interface IPackageDialogService
        Inherits IDialogDisplayer

        ''' <summary>The name picker, opened on a name index and suffix of the package's name table.</summary>
        Function CreateSelectNameViewModel(nameIndex As Integer, suffix As Integer) As SelectNameViewModel
        ''' <summary>The object picker, opened on an object index; typeFilter (may be Nothing) limits the classes shown.</summary>
        Function CreateSelectObjectReferenceViewModel(reference As Integer, typeFilter As String) As SelectObjectReferenceViewModel
        ''' <summary>The import entry dialog for a new entry.</summary>
        Function CreateNewObjectImportViewModel() As CreateObjectImportViewModel
        ''' <summary>The import entry dialog on an entry of the import table.</summary>
        Function CreateEditObjectImportViewModel(value As IObjectImportAdapter) As CreateObjectImportViewModel
        ''' <summary>The dialog that maps the names and objects of data imported from another package to this one's.</summary>
        Function CreateImportObjectsDialog(sourceObjectName As String, targetObjectName As String, parentPackageName As String, names As IEnumerable(Of NameEntryExport), objectReferences As IEnumerable(Of ObjectReferenceEntryExport)) As Dialogs.ImportObjects.MainViewModel
        ''' <summary>Shows a dialog closed with Open or Cancel; the result is True when it was opened.</summary>
        Overloads Function ShowDialogAsync(dialog As CancellableDialogViewModelBase) As Task(Of Boolean)
        ReadOnly Property NameManager As INameManager
        ReadOnly Property ObjectExportManager As IObjectExportManager
        ''' <summary>The package's object list, which new objects join and leave.</summary>
        ReadOnly Property ObjectManager As IObjectManager
    End Interface
End Namespace
