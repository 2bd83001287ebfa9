' Presents a package's object exports as summary items arranged in a tree, lets the user filter
' them by group path and by type, and tracks how many have unsaved changes. Initialize builds one
' summary per export on the first call, or reuses the current items on later calls. It groups
' children by parent group index, gives each parent its sorted children and numbers the tree from
' its name-sorted roots. AddObject, AddObjects and RemoveObject change the package first, then
' clear _isLoaded and call Initialize so the tree and indexes are rebuilt. Property changes raised
' by items come back through OnObjectPropertyChanged to refresh the dirty count or the filter.
Imports System.ComponentModel
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Services
Imports UPK.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GamePatches
Imports UPK.Utils.GameProfiles

Namespace Packages.ObjectCollection
    Public Class MainViewModel
        Inherits FilteredCollectionViewModelBase(Of ObjectSummaryViewModel, UPK.Explorer.Packages.Objects.MainViewModel)
        Implements IObjectManager

        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _dialogService As IPackageDialogService
        Private ReadOnly _gameComponent As IGameComponent
        Private ReadOnly _textureRepo As ITextureRepository
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        ''' <summary>
        ''' Maps a parent group index to the summaries that name it as their parent; Initialize
        ''' clears and refills it on each reload.
        ''' </summary>
        Private ReadOnly _groupDico As Dictionary(Of Integer, List(Of ObjectSummaryViewModel)) = New Dictionary(Of Integer, List(Of ObjectSummaryViewModel))
        Private ReadOnly _isSinglePackage As Boolean
        ''' <summary>
        ''' Set by Initialize to the items with no parent group, sorted by name.
        ''' </summary>
        Private _rootItems As IEnumerable(Of ObjectSummaryViewModel)
        ''' <summary>
        ''' While false, the next Initialize rebuilds the tree; add and remove clear it to force
        ''' that rebuild.
        ''' </summary>
        Private _isLoaded As Boolean
        Private _isDirty As Boolean
        Private _isDirtyCount As Integer
        Private _typeSearchFilter As String
        ''' <summary>
        ''' True only while UpdateFilter runs because an item's IsExpanded changed;
        ''' GetSubFilteredItems reads it to choose how to handle a selected item that became hidden.
        ''' </summary>
        Private _isExpanding As Boolean
        Private _exactTypeMatch As Boolean

        ''' <summary>
        ''' Throws ArgumentNullException for any of the four service arguments; isSinglePackage is
        ''' passed unchanged to every summary this class creates.
        ''' </summary>
        Public Sub New(package As IPackageAdapter, dialogService As IPackageDialogService, gameComponent As IGameComponent, externalStorageResolver As IExternalStorageResolver, isSinglePackage As Boolean)
            If package Is Nothing Then
                Throw New ArgumentNullException(NameOf(package))
            End If

            If dialogService Is Nothing Then
                Throw New ArgumentNullException(NameOf(dialogService))
            End If

            If gameComponent Is Nothing Then
                Throw New ArgumentNullException(NameOf(gameComponent))
            End If

            If externalStorageResolver Is Nothing Then
                Throw New ArgumentNullException(NameOf(externalStorageResolver))
            End If

            _package = package
            _dialogService = dialogService
            _gameComponent = gameComponent
            _externalStorageResolver = externalStorageResolver
            _isSinglePackage = isSinglePackage
        End Sub

        ''' <summary>
        ''' Switches the type filter between whole-string equality and substring matching, ignoring
        ''' case, and re-runs the filter on change.
        ''' </summary>
        Public Property ExactTypeMatch As Boolean
            Get
                Return _exactTypeMatch
            End Get
            Set(value As Boolean)
                If value <> _exactTypeMatch Then
                    _exactTypeMatch = value
                    OnPropertyChanged(NameOf(ExactTypeMatch))
                    UpdateFilter()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The busyness service does not notify through this class, so Initialize raises IsBusy
        ''' itself before and after loading.
        ''' </summary>
        Public ReadOnly Property IsBusy As Boolean
            Get
                Return Busyness.IsBusy
            End Get
        End Property

        ''' <summary>
        ''' A null or empty value turns type filtering off in GetSubFilteredItems.
        ''' </summary>
        Public Property TypeSearchFilter As String
            Get
                Return _typeSearchFilter
            End Get
            Set(value As String)
                If value <> _typeSearchFilter Then
                    _typeSearchFilter = value
                    OnPropertyChanged(NameOf(TypeSearchFilter))
                    UpdateFilter()
                End If
            End Set
        End Property

        Public Property IsDirty As Boolean
            Get
                Return _isDirty
            End Get
            Set(value As Boolean)
                If value <> _isDirty Then
                    _isDirty = value
                    OnPropertyChanged(NameOf(IsDirty))
                End If
            End Set
        End Property

        Public Property IsDirtyCount As Integer
            Get
                Return _isDirtyCount
            End Get
            Set(value As Integer)
                If value <> _isDirtyCount Then
                    _isDirtyCount = value
                    OnPropertyChanged(NameOf(IsDirtyCount))
                End If
            End Set
        End Property

        Public ReadOnly Property RootItems As IEnumerable(Of ObjectSummaryViewModel)
            Get
                Return _rootItems
            End Get
        End Property

        ''' <summary>
        ''' The items list already exists here, so Initialize takes its reuse path and rebuilds the
        ''' tree with the new summary included. The new item is then found again by export reference
        ''' to select it.
        ''' </summary>
        Public Sub AddObject(value As IObjectAdapter) Implements IObjectManager.AddObject
            _package.AddObject(value)
            Dim vm As ObjectSummaryViewModel = New ObjectSummaryViewModel(_package, value, _dialogService, _gameComponent, _externalStorageResolver, _isSinglePackage)
            vm.IsVisible = True
            AddHandler vm.PropertyChanged, AddressOf OnObjectPropertyChanged
            MyBase.AddItem(vm)
            _isLoaded = False
            Initialize()
            ' Make sure we select the inserted object
            SelectedItem = Items.FirstOrDefault(Function(x) ReferenceEquals(x.ObjectExport, value.ExportObject))
            UpdateIsDirty()
        End Sub

        ''' <summary>
        ''' Unlike AddObject, each summary gets its detail created up front and the selection is
        ''' left alone. Initialize runs only once after all additions, and runs even when the
        ''' sequence is empty.
        ''' </summary>
        Public Sub AddObjects(values As IEnumerable(Of IObjectAdapter))
            For Each value In values
                _package.AddObject(value)
                Dim vm As ObjectSummaryViewModel = New ObjectSummaryViewModel(_package, value, _dialogService, _gameComponent, _externalStorageResolver, _isSinglePackage)
                vm.IsVisible = True
                AddHandler vm.PropertyChanged, AddressOf OnObjectPropertyChanged
                vm.CreateDetail()
                MyBase.AddItem(vm)
            Next

            _isLoaded = False
            Initialize()
            UpdateIsDirty()
        End Sub

        ''' <summary>
        ''' The object must already have a summary in the list, or vm.Index fails. After the rebuild
        ''' the item whose Index is one less is selected; removing the item at index 5 selects index
        ''' 4, while removing index 0 leaves nothing selected.
        ''' </summary>
        Public Sub RemoveObject(value As IObjectAdapter) Implements IObjectManager.RemoveObject
            _package.RemoveObject(value)
            Dim vm = _items.FirstOrDefault(Function(x) ReferenceEquals(value.ExportObject, x.ObjectExport))
            Dim vmIndex = vm.Index
            RemoveHandler vm.PropertyChanged, AddressOf OnObjectPropertyChanged
            vm.Dispose()
            MyBase.RemoveItem(vm)
            _isLoaded = False
            Initialize()
            ' Select previous object so we can remove multiple objects at once
            SelectedItem = Items.FirstOrDefault(Function(x) x.Index = vmIndex - 1)
            UpdateIsDirty()
        End Sub

        ''' <summary>
        ''' On a reload both loops rely on the list position of each summary equalling its export
        ''' index. This is because _groupDico is keyed by parent group index and looked up by that
        ''' position.
        ''' </summary>
        Public Overrides Sub Initialize()
            If Not _isLoaded Then
                Dim exports = _package.ObjectExports
                Dim count = _package.ObjectExports.Count()
                ' Aims for about 400 progress updates: 10,000 exports gives CInt(25) = 25, so
                ' progress is reported every 25 items, and under 600 exports the result is at most
                ' 1, so every item reports.
                Dim progressInterval = Math.Max(1, CInt(count / 400))
                Busyness.SetBusyness("Loading objects...", count)
                OnPropertyChanged(NameOf(IsBusy))
                Dim vms = New List(Of ObjectSummaryViewModel)
                ' _items is still Nothing only before the first load; afterwards summaries are
                ' reused so their state and event handlers survive.
                Dim isCollectionReset = _items Is Nothing
                If isCollectionReset Then
                    For index As Integer = 0 To count - 1
                        Dim objectExport = exports(index)
                        Dim vm = New ObjectSummaryViewModel(_package, objectExport, _dialogService, _gameComponent, _externalStorageResolver, _isSinglePackage)
                        AddHandler vm.PropertyChanged, AddressOf OnObjectPropertyChanged
                        AddToParentIndex(vm)
                        vms.Add(vm)
                        If index Mod progressInterval = 0 Then
                            Busyness.SetProgress(index + 1)
                        End If
                    Next
                Else
                    _groupDico.Clear()
                    ' Sorting by export index puts each summary at the list position the grouping
                    ' loop below uses as its group key.
                    vms.AddRange(_items.OrderBy(Function(x) x.ObjectExport.Index))
                    For Each vm As ObjectSummaryViewModel In vms
                        AddToParentIndex(vm)
                        ' Reset runs after the summary is re-added to the group map, so the loop
                        ' below can re-initialize it with fresh children.
                        vm.Reset()
                    Next
                End If

                Busyness.SetBusyness("Initializing objects...", count)

                For index As Integer = 0 To count - 1
                    Dim vm = vms(index)
                    ' Only summaries that are the parent of at least one other receive Initialize,
                    ' with their children sorted by Name.
                    If _groupDico.ContainsKey(index) Then
                        vm.Initialize(_groupDico(index).OrderBy(Function(x) x.Name).ToArray())
                    End If
                    If index Mod progressInterval = 0 Then
                        Busyness.SetProgress(index + 1)
                    End If
                Next

                Dim vmsWithoutParents = vms.Where(Function(x) Not x.ParentGroupIndex.HasValue).OrderBy(Function(x) x.Name).ToArray()
                _rootItems = vmsWithoutParents
                Dim lastIndex As Integer = 0
                For Each vm As ObjectSummaryViewModel In vmsWithoutParents
                    vm.BuildIndex(lastIndex)
                Next

                ' The first load hands the base class the whole ordered list; later loads refresh
                ' the collection it already holds.
                If isCollectionReset Then
                    LoadItems(vms.OrderBy(Function(x) x.Index).ToArray())
                Else
                    RefreshItems(vms.OrderBy(Function(x) x.Index).ToArray())
                End If

                Busyness.SetIdleness()
                OnPropertyChanged(NameOf(RootItems))
                OnPropertyChanged(NameOf(IsBusy))
                _isLoaded = True
            End If

            ' The base Initialize runs on every call, even when no reload was needed.
            MyBase.Initialize()
        End Sub

        ''' <summary>
        ''' Produces one update per dirty item; unchanged items contribute nothing.
        ''' </summary>
        Public Function GetPackagePatchEntry() As IEnumerable(Of ObjectUpdate)
            Dim objectUpdates = New List(Of ObjectUpdate)
            For Each vm As ObjectSummaryViewModel In _items.Where(Function(x) x.IsDirty).ToArray()
                objectUpdates.Add(vm.GetPackagePatchEntry())
            Next
            Return objectUpdates
        End Function

        ''' <summary>
        ''' Exports whose index is above originalExportCount - 1 are treated as added by the patch.
        ''' For example, with 100 original exports, indexes 0 to 99 update existing summaries and
        ''' 100 onward become new objects. Updates are applied in ascending export index and all
        ''' share one NullReferenceRemapper. New objects are added together at the end through
        ''' AddObjects.
        ''' </summary>
        Public Sub LoadGamePatch(objectUpdates As IEnumerable(Of ObjectUpdate), originalExportCount As Integer)
            Dim originalExportIndex As Integer = originalExportCount - 1
            Dim nullReferenceRemapper = New NullReferenceRemapper
            Dim addedObjects = New List(Of IObjectAdapter)
            For Each objectUpdate As ObjectUpdate In (From x In objectUpdates Order By x.ObjectExportIndex).ToArray()
                Dim wasAdded = objectUpdate.ObjectExportIndex > originalExportIndex
                Dim objectExportAdapter = _package.ObjectExports(objectUpdate.ObjectExportIndex)
                Dim objectAdapter As IObjectAdapter = Nothing
                If wasAdded Then
                    objectAdapter = _package.CreateObjectAdapter(objectExportAdapter)
                    objectAdapter.IsNew = True
                    objectAdapter.LoadObjectUpdate(objectUpdate, _package.Names.NameProvider, nullReferenceRemapper)
                    addedObjects.Add(objectAdapter)
                Else
                    ' Each existing export must have a summary here, since the result is used
                    ' without a Nothing check.
                    Dim summaryVm = _items.FirstOrDefault(Function(x) ReferenceEquals(x.ObjectExport, objectExportAdapter))
                    ' Requests the header item update from the object export
                    summaryVm.CreateDetail()
                    summaryVm.LoadGamePatch(objectUpdate, nullReferenceRemapper)
                End If
            Next
            AddObjects(addedObjects)
        End Sub

        ''' <summary>
        ''' Only dirty items are saved, and a Nothing result is dropped, so the returned list can be
        ''' shorter than the dirty count.
        ''' </summary>
        Public Function Save() As IEnumerable(Of ObjectUpdateResult)
            Dim objectResults = New List(Of ObjectUpdateResult)
            Dim objectVms = _items.Where(Function(x) x.IsDirty).ToArray()
            For Each objectVm As ObjectSummaryViewModel In objectVms
                Dim result = objectVm.Save()
                If result IsNot Nothing Then
                    objectResults.Add(result)
                End If
            Next
            Return objectResults
        End Function

        Protected Overrides Function CreateDetail(item As ObjectSummaryViewModel) As UPK.Explorer.Packages.Objects.MainViewModel
            Return item.CreateDetail()
        End Function

        ''' <summary>
        ''' A dirty detail is kept so unsaved edits are not lost. Otherwise the summary with the
        ''' same export reference drops its detail, and First throws if none matches.
        ''' </summary>
        Protected Overrides Sub DisposeDetail(detail As UPK.Explorer.Packages.Objects.MainViewModel)
            If detail.IsDirty Then
                Return
            End If

            _items.First(Function(x) ReferenceEquals(x.ObjectExport, detail.ObjectExport)).ClearDetail()
        End Sub

        Protected Overrides Sub OnDispose()
            If _items IsNot Nothing Then
                ' Handlers are detached before each item is disposed so this view model stops
                ' receiving their property changes.
                _items.ToList().ForEach(Sub(x)
                                            RemoveHandler x.PropertyChanged, AddressOf OnObjectPropertyChanged
                                            x.Dispose()
                                        End Sub)
            End If

            MyBase.OnDispose()
        End Sub

        Protected Overrides Function IsFiltered(item As ObjectSummaryViewModel, searchFilter As String) As Boolean
            ' Case-insensitive substring match on the item's group path, done by lower-casing both
            ' sides.
            Return item.GroupPath.ToLower().Contains(searchFilter.ToLower())
        End Function

        ''' <summary>
        ''' Filter logic of the objects by type
        ''' </summary>
        Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of ObjectSummaryViewModel), isFiltering As Boolean) As IEnumerable(Of ObjectSummaryViewModel)
            ' A non-empty type filter narrows the items and forces filtering mode, even when the
            ' base class passed isFiltering as False.
            If Not String.IsNullOrEmpty(_typeSearchFilter) Then
                If ExactTypeMatch Then
                    items = items.Where(Function(x) x.Type.ToLower().Equals(_typeSearchFilter.ToLower())).ToArray()
                Else
                    items = items.Where(Function(x) x.Type.ToLower().Contains(_typeSearchFilter.ToLower())).ToArray()
                End If

                isFiltering = True
            End If

            If isFiltering Then
                ' Every item is hidden first and the matches are shown afterwards; in the opposite
                ' order the matches would end up hidden.
                _items.ToList().ForEach(Sub(x)
                                            x.SetFilter(False)
                                        End Sub)
                items.ToList().ForEach(Sub(x)
                                           x.SetFilter(True)
                                       End Sub)
            Else
                _items.ToList.ForEach(Sub(x)
                                          x.ClearFilter()
                                      End Sub)
                ' With no filter, collapsing a group can hide the selected item, so the selection
                ' is either moved to its first visible parent or the item is expanded into view.
                If SelectedItem IsNot Nothing AndAlso Not SelectedItem.IsVisible Then
                    If _isExpanding Then
                        ' We are expanding, we want to see the action in place
                        ' If you expanded something and it automatically closes when you release the mouse it's not very pleasant
                        SelectedItem = SelectedItem.GetFirstVisibleParent()
                    Else
                        ' We expanded via some other method (like pressing enter on the found item), we want to see the item
                        SelectedItem.AutoExpand(False)
                    End If
                End If
            End If

            ' The result is taken from the full item list by visibility, not from the items
            ' argument.
            Return _items.Where(Function(x) x.IsVisible).ToArray
        End Function

        ''' <summary>
        ''' Items with no parent group are skipped here and become roots in Initialize.
        ''' </summary>
        Private Sub AddToParentIndex(vm As ObjectSummaryViewModel)
            If vm.ParentGroupIndex.HasValue Then
                If _groupDico.ContainsKey(vm.ParentGroupIndex) Then
                    _groupDico(vm.ParentGroupIndex).Add(vm)
                Else
                    _groupDico.Add(vm.ParentGroupIndex, New List(Of ObjectSummaryViewModel) From {vm})
                End If
            End If
        End Sub

        Private ReadOnly Property Busyness As IBusynessService
            Get
                ' Resolved from the service locator on every access rather than stored.
                Return ServiceLocator.Instance.GetService(Of IBusynessService)()
            End Get
        End Property

        ''' <summary>
        ''' When the object is modified we must update the dirty status of the package
        ''' </summary>
        Private Sub OnObjectPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' NameOf(IsDirty) yields the text IsDirty, which matches the summary item's own
            ' IsDirty notification.
            If e.PropertyName = NameOf(IsDirty) Then
                UpdateIsDirty()
            ElseIf e.PropertyName = NameOf(ObjectSummaryViewModel.IsExpanded) Then
                ' The flag is set only around this UpdateFilter call, so GetSubFilteredItems can
                ' tell an expansion apart from other filter updates.
                _isExpanding = True
                UpdateFilter()
                _isExpanding = False
            End If
        End Sub

        ''' <summary>
        ''' Recounts dirty items over the whole list each time. The setters raise change
        ''' notifications only when the count or flag actually changes.
        ''' </summary>
        Private Sub UpdateIsDirty()
            IsDirtyCount = _items.Count(Function(x) x.IsDirty)
            IsDirty = IsDirtyCount > 0
        End Sub
    End Class
End Namespace
