' Builds the content of the tabbed package dialog, either for one package or for a set of packages
' that belong to a game component. Each tab is a LazyTabItemViewModel made from a header and a
' factory delegate, so building each tab's own view model is left to that delegate instead of this
' constructor. Both constructors set the title and then call InitTabItems, which adds the tabs in
' a fixed order and selects the first one. The isSinglePackage flag changes some tab headers and
' is passed on to several tab view models. Disposal disposes every tab and drops the list and the
' selection.
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.TextureCollections
Imports UPK.Explorer.TexturePacks
Imports UPK.Explorer.Utils
Imports UPK.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Public Class ContentViewModel : Inherits DialogViewModelBase

    Private ReadOnly _title As String
    Public ReadOnly Property Title As String
        Get
            Return _title
        End Get
    End Property

    Private _tabItems As List(Of LazyTabItemViewModel) = New List(Of LazyTabItemViewModel)
    Public ReadOnly Property TabItems As IEnumerable(Of LazyTabItemViewModel)
        Get
            Return _tabItems
        End Get
    End Property

    Private _selectedTabItem As LazyTabItemViewModel
    Public Property SelectedTabItem As LazyTabItemViewModel
        Get
            Return _selectedTabItem
        End Get
        Set(value As LazyTabItemViewModel)
            ' The comparison is by reference, so assigning the instance already selected raises no
            ' change notification.
            If Not (ReferenceEquals(value, _selectedTabItem)) Then
                _selectedTabItem = value
                OnPropertyChanged(NameOf(SelectedTabItem))
            End If
        End Set
    End Property

    Public Sub New(package As IPackageAdapter,
                   externalStorageResolver As IExternalStorageResolver,
                   gameComponent As IGameComponent,
                   textureRepo As ITextureRepository,
                   dialogDisplayer As IDialogDisplayer)
        ' For a single package, the title is the package file's full path.
        _title = package.FileInfo.FullName
        InitTabItems({package}, externalStorageResolver, gameComponent, True, textureRepo, dialogDisplayer)
    End Sub

    Public Sub New(packages As IEnumerable(Of IPackageAdapter),
                   externalStorageResolver As IExternalStorageResolver,
                   gameComponent As IGameComponent,
                   textureRepo As ITextureRepository,
                   dialogDisplayer As IDialogDisplayer)
        ' The game's display name is suffixed by ": " and the component name for a DLC, or by "
        ' (Unknown game)" otherwise when the game is unknown; the DLC branch is checked first, so
        ' a DLC of an unknown game gets only the DLC suffix.
        _title = gameComponent.Game.DisplayName
        If gameComponent.IsDLC Then
            _title &= ": " & gameComponent.DisplayName
        ElseIf gameComponent.Game.IsUnknownGame Then
            _title &= " (Unknown game)"
        End If
        InitTabItems(packages, externalStorageResolver, gameComponent, False, textureRepo, dialogDisplayer)
    End Sub

    Private Sub InitTabItems(packages As IEnumerable(Of IPackageAdapter),
                             externalStorageResolver As IExternalStorageResolver,
                             gameComponent As IGameComponent,
                             isSinglePackage As Boolean,
                             textureRepo As ITextureRepository,
                             dialogDisplayer As IDialogDisplayer)

        ' Tab order is fixed: Extract textures, the texture pack tab, the optional edit tab,
        ' Meshes, then Load order.
        _tabItems.Add(New LazyTabItemViewModel("Extract textures", Function()
                                                                   Dim vm As UPK.Explorer.TextureCollections.MainViewModel = New UPK.Explorer.TextureCollections.MainViewModel(gameComponent, textureRepo, externalStorageResolver, dialogDisplayer)
                                                                   vm.Initialize()
                                                                   Return vm
                                                               End Function))
        Dim createTexturePackTabHeader As String = "Create texture pack"
        If isSinglePackage Then createTexturePackTabHeader = "Inject textures"
        _tabItems.Add(New LazyTabItemViewModel(createTexturePackTabHeader, Function()
                                                                           ' The repository is wrapped in a provider, and Close
                                                                           ' is handed over so this tab can close the dialog
                                                                           ' itself.
                                                                           Dim vm As New UPK.Explorer.TexturePacks.MainViewModel(isSinglePackage, packages, gameComponent, New Services.TextureRepositoryProvider(textureRepo), dialogDisplayer, AddressOf Close)
                                                                           vm.Initialize()
                                                                           Return vm
                                                                       End Function))
        ' The edit tab is added only when the workspace mode compares at or above Managing, so
        ' this relies on the ordering of the Mode values.
        If Workspace.Mode >= Mode.Managing Then
            Dim editPackagesTabHeader As String = "Edit packages"
            If isSinglePackage Then editPackagesTabHeader = "Edit package"
            _tabItems.Add(New LazyTabItemViewModel(editPackagesTabHeader, Function() New UPK.Explorer.PackageCollections.MainViewModel(packages, gameComponent, externalStorageResolver, isSinglePackage, dialogDisplayer)))
        End If
        _tabItems.Add(New LazyTabItemViewModel("Meshes", Function()
                                                         Dim vm As New UPK.Explorer.MeshCollections.MainViewModel(packages, gameComponent, isSinglePackage, externalStorageResolver)
                                                         vm.Initialize()
                                                         Return vm
                                                     End Function))
        ' No Initialize call is made here because this view model starts its own work from its
        ' constructor.
        _tabItems.Add(New LazyTabItemViewModel("Load order", Function() New UPK.Explorer.PackageLoadOrder.MainViewModel(packages, externalStorageResolver)))

        ' At least four tabs are always added above, so this always selects the "Extract textures"
        ' tab.
        SelectedTabItem = _tabItems.FirstOrDefault
    End Sub

    Protected Overrides Sub OnDispose()
        ' The list is set to Nothing after disposal, so a second call skips disposing the tabs
        ' again.
        If _tabItems IsNot Nothing Then
            _tabItems.ForEach(Sub(x) x.Dispose())
            _tabItems = Nothing
        End If

        ' The field is cleared directly, so no change notification is raised while disposing.
        _selectedTabItem = Nothing
        MyBase.OnDispose()
    End Sub

End Class
