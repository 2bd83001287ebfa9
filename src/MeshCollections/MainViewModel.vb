' Builds the mesh list for a set of packages and lets the user filter it by name and by static or
' skeletal kind. ReloadAsync runs Reload on a worker thread. Reload scans each package's static
' and skeletal mesh exports and groups them by the key from GetKey. ReloadAsync then wraps each
' group in a MeshSummaryViewModel, sorted by name. Changing GroupByObjectId reruns the whole
' reload, while the two kind toggles only reapply the filter. Details are built by the selected
' item, and DisposeDetail hands a detail back to the item with the same name so it can be
' released.
Imports PropertyChanged
Imports UPK.Explorer.Meshes
Imports UPK.Explorer.Services
Imports UPK.Explorer.TextureCollections
Imports UPK.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles

Namespace MeshCollections
    Public Class MainViewModel
        Inherits FilteredCollectionViewModelBase(Of MeshSummaryViewModel, Meshes.MainViewModel)

        Private ReadOnly _packages As IEnumerable(Of IPackageAdapter)
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _gameComponent As IGameComponent

        Private _groupByObjectId As Boolean
        Private _showStaticMeshes As Boolean
        Private _showSkeletalMeshes As Boolean

        Public Sub New(packages As IEnumerable(Of IPackageAdapter), gameComponent As IGameComponent, isSinglePackage As Boolean, externalStorageResolver As IExternalStorageResolver)
            If packages Is Nothing Then
                Throw New ArgumentNullException("packages")
            End If

            _packages = packages
            _IsSinglePackage = isSinglePackage
            ' Each kind toggle starts on only if at least one package's profile supports that mesh
            ' kind, so unsupported kinds start hidden.
            _showStaticMeshes = _packages.Any(Function(x) x.Profile.Mesh.StaticMesh.IsSupported)
            _showSkeletalMeshes = _packages.Any(Function(x) x.Profile.Mesh.SkeletalMesh.IsSupported)
            _groupByObjectId = True
            _externalStorageResolver = externalStorageResolver
            _gameComponent = gameComponent
        End Sub

        Public Property ShowStaticMeshes As Boolean
            Get
                Return _showStaticMeshes
            End Get
            Set(value As Boolean)
                If value <> _showStaticMeshes Then
                    _showStaticMeshes = value
                    OnPropertyChanged
                    ' Only the filter is reapplied here; the loaded items stay as they are.
                    UpdateFilter
                End If
            End Set
        End Property
        ''' <summary>
        ''' Automatic notification is suppressed; ReloadAsync raises it explicitly after both counts
        ''' are set.
        ''' </summary>
        <DoNotNotify>
        Public Property StaticMeshCount As Integer

        Public Property ShowSkeletalMeshes As Boolean
            Get
                Return _showSkeletalMeshes
            End Get
            Set(value As Boolean)
                If value <> _showSkeletalMeshes Then
                    _showSkeletalMeshes = value
                    OnPropertyChanged
                    UpdateFilter
                End If
            End Set
        End Property
        <DoNotNotify>
        Public Property SkeletalMeshCount As Integer

        Public ReadOnly Property IsSinglePackage As Boolean

        Public Property GroupByObjectId As Boolean
            Get
                Return _groupByObjectId
            End Get
            Set(value As Boolean)
                If value <> _groupByObjectId Then
                    _groupByObjectId = value
                    OnPropertyChanged
                    ' Regrouping changes the keys that Reload builds, so the items must be
                    ' rebuilt, not just refiltered; the reload is started without waiting for it.
                    Call ReloadAsync("Loading...")
                End If
            End Set
        End Property

        Public Overrides Sub Initialize()
            Call InitializeAsync()
        End Sub

        ''' <summary>
        ''' Collects, for one grouping key, the object id, the mesh kind and every package in which
        ''' that export was found.
        ''' </summary>
        Private Class MeshPackage
            Private ReadOnly _packages As New List(Of IPackageAdapter)

            Public Sub New(id As String, isStaticMesh As Boolean)
                Me.Id = id
                Me.IsStaticMesh = isStaticMesh
            End Sub

            Public ReadOnly Property Id As String
            Public ReadOnly Property Packages As IEnumerable(Of IPackageAdapter)
                Get
                    Return _packages
                End Get
            End Property
            Public ReadOnly Property IsStaticMesh As Boolean

            Public Sub AddPackage(package As IPackageAdapter)
                _packages.Add(package)
            End Sub
        End Class

        Private Function Reload() As IEnumerable(Of MeshPackage)
            ' Static and skeletal meshes are kept in separate dictionaries, so the same key in
            ' both kinds yields two entries rather than one merged entry.
            Dim staticMeshPackages As New Dictionary(Of String, MeshPackage)
            Dim skeletalMeshPackages As New Dictionary(Of String, MeshPackage)

            Dim index = 0
            Dim total = _packages.Count
            Busyness.SetBusyness("Loading packages...", total)
            ' Progress is reported about 400 times at most, e.g. 1000 packages gives CInt(2.5) = 2
            ' (banker's rounding), so every second package; under 200 packages the result rounds
            ' to 0 and is raised to 1.
            Dim threshold = Math.Max(1, CInt(total / 400))
            For Each package In _packages
                If package.Profile.Mesh.StaticMesh.IsSupported Then
                    Dim objectIds = package.GetStaticMeshObjectExports.Select(Function(x) x.ObjectId.ToString).ToArray
                    For Each objectId In objectIds
                        Dim key = GetKey(package, objectId)
                        If Not staticMeshPackages.ContainsKey(key) Then
                            staticMeshPackages.Add(key, New MeshPackage(objectId, True))
                        End If
                        ' When grouping by object id, later packages with the same id append
                        ' themselves here, so one entry lists all packages that contain it.
                        staticMeshPackages(key).AddPackage(package)
                    Next
                End If
                If package.Profile.Mesh.SkeletalMesh.IsSupported Then
                    Dim objectIds = package.GetSkeletalMeshObjectExports.Select(Function(x) x.ObjectId.ToString).ToArray
                    For Each objectId In objectIds
                        Dim key = GetKey(package, objectId)
                        If Not skeletalMeshPackages.ContainsKey(key) Then
                            skeletalMeshPackages.Add(key, New MeshPackage(objectId, False))
                        End If
                        skeletalMeshPackages(key).AddPackage(package)
                    Next
                End If
                If index Mod threshold = 0 Then
                    Busyness.SetProgress(index + 1)
                End If
                index += 1
                ' Cancelling stops the scan early, and the entries collected so far are still
                ' returned.
                If Busyness.IsCancelling Then Exit For
            Next

            ' Statics come before skeletals here, but ReloadAsync re-sorts everything by name.
            Return (staticMeshPackages.Values.Concat(skeletalMeshPackages.Values)).ToArray
        End Function

        ''' <summary>
        ''' Builds the grouping key, e.g. id "Chair" in packages "A.upk" and "B.upk" gives one key
        ''' "Chair" when grouped, and "A.upk\Chair" and "B.upk\Chair" when not.
        ''' </summary>
        Private Function GetKey(package As IPackageAdapter, id As String) As String
            If _groupByObjectId Then
                Return id
            End If

            Return $"{package.RelativePathFileName}\{id}"
        End Function

        Protected Overrides Function IsFiltered(item As MeshSummaryViewModel, searchFilter As String) As Boolean
            ' The match is a case-insensitive substring test on Name, which includes the package
            ' path when entries are not grouped.
            Return item.Name.ToLower.Contains(searchFilter.ToLower)
        End Function

        Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of MeshSummaryViewModel), isFiltering As Boolean) As IEnumerable(Of MeshSummaryViewModel)
            ' Applied after the name filter: each item stays only if the toggle for its mesh kind
            ' is on.
            Return If(items Is Nothing, Nothing, items.Where(Function(x) If(x.IsStaticMesh, ShowStaticMeshes, ShowSkeletalMeshes)).ToArray)
        End Function

        Protected Overrides Function CreateDetail(item As MeshSummaryViewModel) As Meshes.MainViewModel
            ' The package list is only useful when an entry can come from several packages, which
            ' needs grouping by id and more than one package.
            Dim showPackages = _groupByObjectId AndAlso Not _IsSinglePackage
            Return item.GetDetail(showPackages)
        End Function

        Protected Overrides Sub DisposeDetail(detail As Meshes.MainViewModel)
            ' Items are matched by name, and the matching item releases its cached detail so it is
            ' rebuilt on next selection.
            Dim item = _items.FirstOrDefault(Function(x) x.Name = detail.Name)
            If item IsNot Nothing Then
                item.ClearDetail
            End If
        End Sub

        Private ReadOnly Property Busyness As IBusynessService
            Get
                ' The service is looked up on each access, not stored.
                Return ServiceLocator.Instance.GetService(Of IBusynessService)
            End Get
        End Property

        Private Async Function InitializeAsync() As Task
            Await ReloadAsync("Initializing...")
        End Function

        Private Async Function ReloadAsync(message As String) As Task
            ' Clears the selection first so no item from the previous set stays selected while the
            ' list is rebuilt.
            SelectedItem = Nothing
            Busyness.SetBusyness(message)
            ' The package scan runs off the calling thread; the code after the await fills the
            ' items and counts.
            Dim result = Await Task.Run(Function() Reload)
            Dim total = _packages.Count

            LoadItems(result.Select(
                Function(x)
                    Return New MeshSummaryViewModel(x.Id, x.Packages, x.IsStaticMesh, _groupByObjectId, _externalStorageResolver, _gameComponent)
                End Function).
                OrderBy(Function(x) x.Name).
                ToArray)

            ' Counts are taken from the unfiltered result, so they ignore the search text and kind
            ' toggles.
            StaticMeshCount = result.Count(Function(x) x.IsStaticMesh)
            SkeletalMeshCount = result.Count(Function(x) Not x.IsStaticMesh)

            OnPropertyChanged(NameOf(StaticMeshCount))
            OnPropertyChanged(NameOf(SkeletalMeshCount))

            Busyness.SetIdleness
            ' Selects the first visible item, or nothing when the list is empty.
            SelectedItem = Items.FirstOrDefault
        End Function
    End Class
End Namespace
