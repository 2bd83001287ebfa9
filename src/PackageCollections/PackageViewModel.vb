Imports UPK.Explorer.Packages
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GamePatches
Imports UPK.Utils.GameProfiles

Namespace PackageCollections
    ''' <summary>
    ''' One package of the Edit package(s) tab: its object tree and its import table, made when the
    ''' package is first shown, its save and its game patch entry.
    ''' </summary>
    Public Class PackageViewModel
        Inherits ViewModelBase

        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _gameComponent As IGameComponent
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _isSinglePackage As Boolean
        Private ReadOnly _dialogDisplayer As IDialogDisplayer
        ''' <summary>
        ''' _objects and _imports are Nothing until Load and again after Unload. They are always set
        ''' and cleared together, so IsDirty and Save can test _objects alone.
        ''' </summary>
        Private _objects As Packages.ObjectCollection.MainViewModel
        Private _imports As ObjectImportsViewModel
        ''' <summary>
        ''' The name and export table sizes, read by Load before the tables are built.
        ''' GetPackagePatchEntry takes every name past _originalNameCount as added. They are read
        ''' again after each Save, because Save unloads.
        ''' </summary>
        Private _originalNameCount As Integer
        Private _originalExportCount As Integer

        ''' <summary>
        ''' Only package and dialogDisplayer are checked here; gameComponent and
        ''' externalStorageResolver are kept as given and passed on to the object tree when Load
        ''' builds it.
        ''' </summary>
        Public Sub New(package As IPackageAdapter, gameComponent As IGameComponent, externalStorageResolver As IExternalStorageResolver, isSinglePackage As Boolean, dialogDisplayer As IDialogDisplayer)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            If dialogDisplayer Is Nothing Then Throw New ArgumentNullException(NameOf(dialogDisplayer))

            _package = package
            _gameComponent = gameComponent
            _externalStorageResolver = externalStorageResolver
            _isSinglePackage = isSinglePackage
            _dialogDisplayer = dialogDisplayer
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _package.RelativePathFileName
            End Get
        End Property

        Public ReadOnly Property Objects As Packages.ObjectCollection.MainViewModel
            Get
                ' Reading Objects or Imports builds both tables on first access.
                Load()
                Return _objects
            End Get
        End Property

        Public ReadOnly Property [Imports] As ObjectImportsViewModel
            Get
                Load()
                Return _imports
            End Get
        End Property

        Public ReadOnly Property IsDirty As Boolean
            Get
                ' Tests _objects without calling Load, so a package never shown is not dirty and
                ' its tables are not built.
                Return _objects IsNot Nothing AndAlso (_objects.IsDirty OrElse _imports.IsDirty)
            End Get
        End Property

        ''' <summary>
        ''' Writes the package's edits to its file (the objects' saves and the tables), then shows
        ''' the package as it is read again.
        ''' </summary>
        Public Sub Save()
            If Not IsDirty Then Return
            ' The objects' save results go to the updater before the import table is saved and the
            ' file is written with no compression.
            _package.Updater.UpdateObjects(_objects.Save())
            _imports.Save()
            _package.Updater.Write(_package.FileInfo, CompressionFlag.None)
            ' Dropping the tables makes the next read of Objects or Imports rebuild them from the
            ' written package. The notices below make bound views do that read.
            Unload()
            OnPropertyChanged(NameOf(Objects))
            OnPropertyChanged(NameOf([Imports]))
            OnPropertyChanged(NameOf(IsDirty))
        End Sub

        ''' <summary>The edits since the package was read; Nothing when it has none.</summary>
        Public Function GetPackagePatchEntry() As PackagePatchEntry
            If Not IsDirty Then Return Nothing
            ' If the table had 100 names at Load and has 103 now, the entry gets OriginalNameCount
            ' 100 and the three names from index 100 on as added.
            Return New PackagePatchEntry(Name, _originalNameCount, _package.Names.Names.Skip(_originalNameCount).ToArray(),
                                         _imports.GetPackagePatchEntry(), _originalExportCount, _objects.GetPackagePatchEntry().ToArray())
        End Function

        ''' <summary>Loads a patch entry into the package, which must have the names and exports it had when the entry was made.</summary>
        Public Sub LoadGamePatch(entry As PackagePatchEntry)
            If entry Is Nothing Then Throw New ArgumentNullException(NameOf(entry))
            Load()
            ' The current counts are compared, not those captured at Load, so an edited package
            ' that has gained names or exports since it was read is refused.
            If _package.Names.Names.Count <> entry.OriginalNameCount OrElse _package.ObjectExports.Count <> entry.OriginalExportCount Then
                Throw New InvalidOperationException($"The patch of {Name} is for the package with {entry.OriginalNameCount} names and {entry.OriginalExportCount} exports.")
            End If
            ' Names go in first, in the entry's order, then the imports, the new exports and the
            ' object updates.
            For Each added In entry.Names
                _package.NameManager.AddName(added)
            Next
            _imports.LoadGamePatch(entry.Imports)
            ' Only updates at or past OriginalExportCount are new exports, and they are added in
            ' index order. With OriginalExportCount 50 and updates at 3, 51 and 50, exports are
            ' made for 50 and then 51; update 3 changes an existing object only in the next step.
            For Each update In entry.Objects.Where(Function(x) x.ObjectExportIndex >= entry.OriginalExportCount).OrderBy(Function(x) x.ObjectExportIndex)
                _package.ObjectExportManager.AddExport(_package.CreateObjectExportEntry(update.Export))
            Next
            ' Every update, including those of the exports just added, goes to the object tree.
            _objects.LoadGamePatch(entry.Objects, entry.OriginalExportCount)
            OnPropertyChanged(NameOf(IsDirty))
        End Sub

        Protected Overrides Sub OnDispose()
            Unload()
            MyBase.OnDispose()
        End Sub

        Private Sub Load()
            If _objects IsNot Nothing Then Return
            _originalNameCount = _package.Names.Names.Count
            _originalExportCount = _package.ObjectExports.Count
            ' The service is made before the object tree and gets the tree as its ObjectManager
            ' afterwards. This happens before Initialize, because the tree must exist to be passed
            ' in. The import table shares the same service.
            Dim dialogService As New PackageDialogService(_package, _dialogDisplayer)
            _objects = New Packages.ObjectCollection.MainViewModel(_package, dialogService, _gameComponent, _externalStorageResolver, _isSinglePackage)
            dialogService.ObjectManager = _objects
            _objects.Initialize()
            _imports = New ObjectImportsViewModel(_package, dialogService)
            _imports.Initialize()
            AddHandler _objects.PropertyChanged, AddressOf Table_PropertyChanged
            AddHandler _imports.PropertyChanged, AddressOf Table_PropertyChanged
        End Sub

        Private Sub Unload()
            If _objects Is Nothing Then Return
            ' Handlers come off before the tables are disposed, so a disposed table raises nothing
            ' into this view model.
            RemoveHandler _objects.PropertyChanged, AddressOf Table_PropertyChanged
            RemoveHandler _imports.PropertyChanged, AddressOf Table_PropertyChanged
            _objects.Dispose()
            _imports.Dispose()
            _objects = Nothing
            _imports = Nothing
        End Sub

        Private Sub Table_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Only IsDirty is forwarded; other changes of the tables are not raised here.
            If e.PropertyName = NameOf(IsDirty) Then OnPropertyChanged(NameOf(IsDirty))
        End Sub
    End Class
End Namespace
