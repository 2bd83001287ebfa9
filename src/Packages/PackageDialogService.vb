Imports UPK.Explorer.Packages.Dialogs
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

Namespace Packages
    ''' <summary>
    ''' The dialog service of one package: its dialogs work on the package, and are shown by the
    ''' dialog displayer it is given.
    ''' </summary>
    Public Class PackageDialogService
        Implements IPackageDialogService

        ''' <summary>
        ''' Every dialog view model this service creates works on this package.
        ''' </summary>
        Private ReadOnly _package As IPackageAdapter
        ''' <summary>
        ''' Dialogs are only shown through this displayer; this service adds its own step before
        ''' handing them on.
        ''' </summary>
        Private ReadOnly _dialogDisplayer As IDialogDisplayer

        Public Sub New(package As IPackageAdapter, dialogDisplayer As IDialogDisplayer)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            If dialogDisplayer Is Nothing Then Throw New ArgumentNullException(NameOf(dialogDisplayer))

            _package = package
            _dialogDisplayer = dialogDisplayer
        End Sub

        ''' <summary>
        ''' Set by the package's object list once it is made, since the list itself needs the
        ''' service.
        ''' </summary>
        Public Property ObjectManager As IObjectManager Implements IPackageDialogService.ObjectManager

        ''' <summary>
        ''' Both managers are read from the package each time, not kept here.
        ''' </summary>
        Public ReadOnly Property NameManager As INameManager Implements IPackageDialogService.NameManager
            Get
                Return _package.NameManager
            End Get
        End Property

        Public ReadOnly Property ObjectExportManager As IObjectExportManager Implements IPackageDialogService.ObjectExportManager
            Get
                Return _package.ObjectExportManager
            End Get
        End Property

        Public Function CreateSelectNameViewModel(nameIndex As Integer, suffix As Integer) As SelectNameViewModel Implements IPackageDialogService.CreateSelectNameViewModel
            ' The dialog gets the package's whole name list, with nameIndex and suffix passed as
            ' given.
            Return New SelectNameViewModel(_package.Names.Names, nameIndex, suffix)
        End Function

        Public Function CreateSelectObjectReferenceViewModel(reference As Integer, typeFilter As String) As SelectObjectReferenceViewModel Implements IPackageDialogService.CreateSelectObjectReferenceViewModel
            ' The reference and typeFilter are passed on unchanged, and the dialog reads the
            ' package itself.
            Return New SelectObjectReferenceViewModel(_package, reference, typeFilter)
        End Function

        Public Function CreateNewObjectImportViewModel() As CreateObjectImportViewModel Implements IPackageDialogService.CreateNewObjectImportViewModel
            ' Creating and editing an import use the same view model; only the edit form is given
            ' the existing import.
            Return New CreateObjectImportViewModel(_package)
        End Function

        Public Function CreateEditObjectImportViewModel(value As IObjectImportAdapter) As CreateObjectImportViewModel Implements IPackageDialogService.CreateEditObjectImportViewModel
            Return New CreateObjectImportViewModel(_package, value)
        End Function

        Public Function CreateImportObjectsDialog(sourceObjectName As String, targetObjectName As String, parentPackageName As String, names As IEnumerable(Of NameEntryExport), objectReferences As IEnumerable(Of ObjectReferenceEntryExport)) As Dialogs.ImportObjects.MainViewModel Implements IPackageDialogService.CreateImportObjectsDialog
            ' Me is passed so that the import dialog can create and show its own dialogs through
            ' this service.
            Return New Dialogs.ImportObjects.MainViewModel(_package, sourceObjectName, targetObjectName, parentPackageName, names, objectReferences, Me)
        End Function

        ''' <summary>The dialog shows its own dialogs through this service too.</summary>
        Public Function ShowDialogAsync(dialog As DialogViewModelBase) As Task Implements IDialogDisplayer.ShowDialogAsync
            If dialog Is Nothing Then Throw New ArgumentNullException(NameOf(dialog))
            ' The null check comes before Displayer is set, and each nested dialog shown later
            ' passes through here and gets the same Displayer.
            dialog.Displayer = Me
            Return _dialogDisplayer.ShowDialogAsync(dialog)
        End Function

        Public Async Function ShowDialogAsync(dialog As CancellableDialogViewModelBase) As Task(Of Boolean) Implements IPackageDialogService.ShowDialogAsync
            ' Without the CType, a CancellableDialogViewModelBase would bind to this same overload
            ' and the method would call itself for ever.
            Await ShowDialogAsync(CType(dialog, DialogViewModelBase))
            ' IsCancelled is read only once the shown dialog has finished, so a cancelled dialog
            ' gives False and any other close gives True.
            Return Not dialog.IsCancelled
        End Function

    End Class
End Namespace
