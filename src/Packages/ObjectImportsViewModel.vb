' Holds view models for a package's object import table. ObjectImportsViewModel loads each import
' adapter from the package and wraps it in an ObjectImportViewModel row. It narrows the rows with
' a name search and three chained sub-filters, on package, type and owner. Editing a row goes
' through a dialog that writes to the adapter, refreshes the row's cached strings and marks the
' row dirty. GetPackagePatchEntry collects the dirty rows into a table update, and LoadGamePatch
' replays an update by appending its new entries.
Imports System.Windows.Input
Imports UPK.Explorer.Packages.Dialogs
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core
Imports UPK.Utils.GamePatches
Imports UPK.Utils.Packages
Imports UPK.Utils.PackageProfiles

Namespace Packages

Public Class ObjectImportsViewModel
    Inherits TableViewModelBase(Of ObjectImportViewModel, IObjectImportAdapter, CreateObjectImportViewModel)

    ''' <summary>
    ''' The three sub-filter texts start as Nothing, and a Nothing or empty filter is skipped
    ''' entirely by its sub-filter step.
    ''' </summary>
    Private _packageSearchFilter As String
    Private _typeSearchFilter As String
    Private _ownerSearchFilter As String

    Public Sub New(package As IPackageAdapter, dialogService As IPackageDialogService)
        MyBase.New(package, dialogService)
    End Sub

    Public Property PackageSearchFilter As String
        Get
            Return _packageSearchFilter
        End Get
        Set
            ' VB string comparison treats Nothing and "" as equal, so clearing a never-set filter
            ' to an empty string neither notifies nor refilters.
            If Value <> _packageSearchFilter Then
                _packageSearchFilter = Value

                OnPropertyChanged(NameOf(PackageSearchFilter))

                UpdateFilter()
            End If
        End Set
    End Property

    Public Property TypeSearchFilter As String
        Get
            Return _typeSearchFilter
        End Get
        Set
            If Value <> _typeSearchFilter Then
                _typeSearchFilter = Value

                OnPropertyChanged(NameOf(TypeSearchFilter))

                UpdateFilter()
            End If
        End Set
    End Property

    Public Property OwnerSearchFilter As String
        Get
            Return _ownerSearchFilter
        End Get
        Set
            If Value <> _ownerSearchFilter Then
                _ownerSearchFilter = Value

                OnPropertyChanged(NameOf(OwnerSearchFilter))

                UpdateFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The removed count is the number of rows that were not new, and the added entries are all
    ''' dirty rows. For example, with 10 original rows, 2 dirty new rows and 1 edited original row,
    ''' the result is 10 removed and 3 added entries.
    ''' </summary>
    Public Function GetPackagePatchEntry() As TableUpdate(Of FObjectImport)
        Dim removedEntryCount As Integer = _items.Count(Function(x) Not x.IsNew)
        Dim addedEntries() As TableEntryUpdate(Of FObjectImport) = _items.Where(Function(x) x.IsDirty). _
            Select(Function(x) x.GetEntryUpdate()). _
            ToArray()
        Return New TableUpdate(Of FObjectImport)(removedEntryCount, addedEntries)
    End Function

    Public Sub LoadGamePatch(tableUpdate As TableUpdate(Of FObjectImport))
        ' Entries are applied in ascending Index order. Any non-new entry throws, and new entries
        ' processed before it stay added.
        For Each entry In tableUpdate.Entries.OrderBy(Function(x) x.Index).ToArray()
            If entry.IsNew Then
                Dim importEntry = _package.CreateObjectImportEntry(entry.Value)
                AddEntry(importEntry)
            Else
                Throw New InvalidOperationException("LoadGamePatch: Object import udpate is not supported")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each row gets the dialog service so that its own edit command can open the edit dialog.
    ''' </summary>
    Protected Overrides Function CreateSummaryViewModel(index As Integer, item As IObjectImportAdapter, profile As IPackageProfile, isNew As Boolean) As ObjectImportViewModel
        Return New ObjectImportViewModel(index, item, profile, _dialogService, isNew)
    End Function

    Protected Overrides Function GetPackageEntries(package As IPackageAdapter) As IEnumerable(Of IObjectImportAdapter)
        Return package.ObjectImports
    End Function

    ''' <summary>
    ''' Builds the import value from the create dialog's package, type and name fields. The owner
    ''' reference comes from the dialog's OwnerRef, and Nothing is passed as the last argument.
    ''' </summary>
    Protected Overrides Function CreateEntry(package As IPackageAdapter, dialog As CreateObjectImportViewModel, lastItem As ObjectImportViewModel) As IObjectImportAdapter
        Dim owner = UObjectReference.Create(dialog.OwnerRef)
        Dim value = FObjectImport.Create(package.Profile, dialog.PackageName, dialog.TypeName, dialog.Name, owner, Nothing)
        Return package.CreateObjectImportEntry(value)
    End Function

    Protected Overrides Sub AddPackageEntry(package As IPackageAdapter, entry As IObjectImportAdapter)
        package.AddObjectImportEntry(entry)
    End Sub

    Protected Overrides Sub RemovePackageEntry(package As IPackageAdapter, entryIndex As Integer, vm As ObjectImportViewModel)
        package.RemoveObjectImportEntry(entryIndex)
    End Sub

    ''' <summary>
    ''' Only the name is lowered here, so a match is case-insensitive only when searchFilter already
    ''' arrives in lower case.
    ''' </summary>
    Protected Overrides Function IsFiltered(item As ObjectImportViewModel, searchFilter As String) As Boolean
        Return item.Name.ToLower().Contains(searchFilter)
    End Function

    Protected Overrides Function CreateEntryDialogViewModel(dialogService As IPackageDialogService) As CreateObjectImportViewModel
        Return dialogService.CreateNewObjectImportViewModel()
    End Function

    ''' <summary>
    ''' The owner filter is applied innermost, then type, then package. Each is a case-insensitive
    ''' substring test. For example, package "core" with owner "obj" and an empty type filter keeps
    ''' rows whose package contains "core" and whose owner contains "obj".
    ''' </summary>
    Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of ObjectImportViewModel), isFiltering As Boolean) As IEnumerable(Of ObjectImportViewModel)
        If String.IsNullOrEmpty(_packageSearchFilter) Then
            Return GetTypeSubFilteredItems(items)
        Else
            Return GetTypeSubFilteredItems(items).
                Where(Function(x) x.PackageName.ToLower().Contains(_packageSearchFilter.ToLower()))
        End If
    End Function

    Private Function GetTypeSubFilteredItems(items As IEnumerable(Of ObjectImportViewModel)) As IEnumerable(Of ObjectImportViewModel)
        If String.IsNullOrEmpty(_typeSearchFilter) Then
            Return GetOwnerSubFilteredItems(items)
        Else
            Return GetOwnerSubFilteredItems(items).
                Where(Function(x) x.TypeName.ToLower().Contains(_typeSearchFilter.ToLower()))
        End If
    End Function

    Private Function GetOwnerSubFilteredItems(items As IEnumerable(Of ObjectImportViewModel)) As IEnumerable(Of ObjectImportViewModel)
        If String.IsNullOrEmpty(_ownerSearchFilter) Then
            Return items
        Else
            Return items.
                Where(Function(x) x.OwnerName.ToLower().Contains(_ownerSearchFilter.ToLower()))
        End If
    End Function

End Class

''' <summary>
''' One table row wrapping a single import adapter. Its display values are plain fields that change
''' only through RefreshStringValues.
''' </summary>
Public Class ObjectImportViewModel
    Inherits TableItemViewModelBase

    Private ReadOnly _dialogService As IPackageDialogService
    Private ReadOnly _value As IObjectImportAdapter
    Private ReadOnly _profile As IPackageProfile
    Private _PackageName As String
    Private _TypeName As String
    Private _Name As String
    Private _OwnerIndex As Integer
    Private _OwnerType As String
    Private _OwnerName As String
    Private _RootTypeName As String
    Private _EntrySize As Integer
    Private _EditCommand As ICommand

    ''' <summary>
    ''' All three dependencies are null-checked before use. EntrySize is computed once here and is
    ''' not recomputed after an edit.
    ''' </summary>
    Public Sub New(index As Integer, value As IObjectImportAdapter, profile As IPackageProfile, dialogService As IPackageDialogService, isNew As Boolean)
        MyBase.New(index, isNew)

        If value Is Nothing Then
            Throw New ArgumentNullException(NameOf(value))
        End If

        If dialogService Is Nothing Then
            Throw New ArgumentNullException(NameOf(dialogService))
        End If

        If profile Is Nothing Then
            Throw New ArgumentNullException(NameOf(profile))
        End If

        _value = value
        _dialogService = dialogService
        _profile = profile

        RefreshStringValues(value, profile)

        _EntrySize = CInt(value.Value.GetCalculatedLocalDataSize(profile))

        EditCommand = New AsyncRelayCommand(AddressOf EditCommandExecute)
    End Sub

    Public ReadOnly Property PackageName As String
        Get
            Return _PackageName
        End Get
    End Property

    Public ReadOnly Property TypeName As String
        Get
            Return _TypeName
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property OwnerIndex As Integer
        Get
            Return _OwnerIndex
        End Get
    End Property

    Public ReadOnly Property OwnerType As String
        Get
            Return _OwnerType
        End Get
    End Property

    Public ReadOnly Property OwnerName As String
        Get
            Return _OwnerName
        End Get
    End Property

    Public ReadOnly Property RootTypeName As String
        Get
            Return _RootTypeName
        End Get
    End Property

    Public Overrides ReadOnly Property EntrySize As Integer
        Get
            Return _EntrySize
        End Get
    End Property

    Public Property EditCommand As ICommand
        Get
            Return _EditCommand
        End Get
        Set(value As ICommand)
            _EditCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Captures the row's current index, the adapter's value and whether the row is new, for use in
    ''' GetPackagePatchEntry.
    ''' </summary>
    Public Function GetEntryUpdate() As TableEntryUpdate(Of FObjectImport)
        Return New TableEntryUpdate(Of FObjectImport)(Index, _value.Value, IsNew)
    End Function

    ''' <summary>
    ''' Edits are already written to the adapter when the dialog closes, so saving only clears the
    ''' dirty flag.
    ''' </summary>
    Public Overrides Sub Save()
        IsDirty = False
    End Sub

    Protected Overrides Sub RestoreValue()

    End Sub

    ''' <summary>
    ''' The properties have no setters, so each cached value is copied here and its change is raised
    ''' explicitly for bindings.
    ''' </summary>
    Private Sub RefreshStringValues(value As IObjectImportAdapter, profile As IPackageProfile)
        _PackageName = value.PackageName.ToString()
        _TypeName = value.TypeName.ToString()
        _Name = value.Name.ToString()
        _OwnerIndex = value.Owner.Index
        _OwnerType = value.Owner.ReferenceType.ToString()
        _OwnerName = value.Owner.ReferenceName
        _RootTypeName = value.RootTypeName.ToString()

        OnPropertyChanged(NameOf(PackageName))
        OnPropertyChanged(NameOf(TypeName))
        OnPropertyChanged(NameOf(Name))
        OnPropertyChanged(NameOf(OwnerIndex))
        OnPropertyChanged(NameOf(OwnerType))
        OnPropertyChanged(NameOf(OwnerName))
        OnPropertyChanged(NameOf(RootTypeName))
    End Sub

    ''' <summary>
    ''' The dialog is seeded from the adapter. Cancelling leaves both the adapter and the dirty flag
    ''' unchanged; otherwise the adapter is updated and the row is marked dirty so the next patch
    ''' includes it.
    ''' </summary>
    Private Async Function EditCommandExecute() As Task
        Dim vm = _dialogService.CreateEditObjectImportViewModel(_value)
        Await _dialogService.ShowDialogAsync(vm)
        If vm.IsCancelled Then
            Return
        End If

        Dim owner = UObjectReference.Create(vm.OwnerRef)
        _value.Update(vm.PackageName, vm.TypeName, vm.Name, owner)
        RefreshStringValues(_value, _profile)

        IsDirty = True
    End Function

End Class

End Namespace
