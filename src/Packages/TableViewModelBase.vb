' Tables of package entries are edited through per-row view models. The table view model reads
' entries from a package adapter, wraps each in a row, and listens to each row's PropertyChanged
' and Deleted events. From these it keeps an aggregate dirty count and a size difference measured
' against the total taken at load time. Undoing a row that was added raises Deleted, and the table
' handles this by removing the entry from both its item list and the package, then shifting later
' rows' indexes down. A second generic layer adds a command that shows a creation dialog and
' appends a new entry unless the dialog was cancelled.
Imports System.Windows.Input
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.PackageProfiles

Namespace Packages

    ''' <summary>
    ''' Base for one table row: Index is its position in the table, and _isNew, fixed at
    ''' construction, decides whether undo removes the row or restores its value.
    ''' </summary>
    Public MustInherit Class TableItemViewModelBase
        Inherits UPK.Presentation.ViewModelBase

        Private ReadOnly _isNew As Boolean
        Private _lenght As Integer
        Private _isDirty As Boolean

        Public MustOverride ReadOnly Property EntrySize As Integer
        Public MustOverride Sub Save()

        Public Event Deleted As EventHandler(Of EventArgs)

        Private _Index As Integer

        Public Sub New(ByVal index As Integer, ByVal isNew As Boolean)
            _Index = index
            _isNew = isNew
            ' The undo command is enabled only while the row is dirty (see UndoCommandCanExecute).
            _UndoCommand = New RelayCommand(AddressOf UndoCommandExecute, AddressOf UndoCommandCanExecute)
        End Sub

        Public ReadOnly Property IsNew As Boolean
            Get
                Return _isNew
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return _Index
            End Get
        End Property

        ''' <summary>
        ''' Notifies only on a real change; the owning table listens for the "IsDirty" name to
        ''' recount dirty rows.
        ''' </summary>
        Public Property IsDirty As Boolean
            Get
                Return _isDirty
            End Get
            Set
                If Value <> _isDirty Then
                    _isDirty = Value
                    OnPropertyChanged("IsDirty")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Called by the table for each row that follows a removed one, so Index keeps matching the
        ''' row's position in the list.
        ''' </summary>
        Public Sub DecreaseIndex()
            _Index -= 1
            OnPropertyChanged("Index")
        End Sub

        ''' <summary>
        ''' Existing rows bring back their earlier value here; new rows never reach this, since undo
        ''' deletes them instead.
        ''' </summary>
        Protected MustOverride Sub RestoreValue()

        Public ReadOnly Property UndoCommand As ICommand

        Private Function UndoCommandCanExecute() As Boolean
            Return IsDirty
        End Function

        ''' <summary>
        ''' A new row has no earlier value to return to, so undo removes it by raising Deleted. The
        ''' table's handler detaches from the row before IsDirty is reset, so that reset causes no
        ''' recount.
        ''' </summary>
        Private Sub UndoCommandExecute()
            If IsNew Then
                RaiseEvent Deleted(Me, EventArgs.Empty)
            Else
                RestoreValue()
            End If
            IsDirty = False
        End Sub

    End Class

    ''' <summary>
    ''' Generic table over row view models TSummary built from package entries TEntry; the four
    ''' MustOverride hooks map between the package's entries and the rows.
    ''' </summary>
    Public MustInherit Class TableViewModelBase(Of TSummary As TableItemViewModelBase, TEntry)
        Inherits FilteredCollectionViewModelBase(Of TSummary)

        ''' <summary>
        ''' Adapter shared with subclasses through the hooks; the constructor rejects Nothing.
        ''' </summary>
        Protected ReadOnly _package As IPackageAdapter
        Protected _isLoaded As Boolean
        Private _isDirty As Boolean
        Private _isDirtyCount As Integer
        ''' <summary>
        ''' _totalLenght is the EntrySize sum taken at load and serves as the baseline;
        ''' _updatedLenght is the current sum after adds, removals or size changes.
        ''' </summary>
        Protected _totalLenght As Long
        Protected _updatedLenght As Long
        Private _sizeDiff As Integer
        Private _isOversized As Boolean

        Protected MustOverride Function CreateSummaryViewModel(ByVal index As Integer, ByVal item As TEntry, ByVal profile As IPackageProfile, ByVal isNew As Boolean) As TSummary
        Protected MustOverride Function GetPackageEntries(ByVal package As IPackageAdapter) As IEnumerable(Of TEntry)
        Protected MustOverride Sub AddPackageEntry(ByVal package As IPackageAdapter, ByVal entry As TEntry)
        Protected MustOverride Sub RemovePackageEntry(ByVal package As IPackageAdapter, ByVal entryIndex As Integer, ByVal vm As TSummary)

        Public Sub New(ByVal package As IPackageAdapter)
            If package Is Nothing Then
                Throw New ArgumentNullException("package")
            End If

            _package = package
        End Sub

        Public Property IsDirty As Boolean
            Get
                Return _isDirty
            End Get
            Set(ByVal value As Boolean)
                If value <> _isDirty Then
                    _isDirty = value
                    OnPropertyChanged("IsDirty")
                End If
            End Set
        End Property

        Public Property IsDirtyCount As Integer
            Get
                Return _isDirtyCount
            End Get
            Set
                If Value <> _isDirtyCount Then
                    _isDirtyCount = Value
                    OnPropertyChanged("IsDirtyCount")
                End If
            End Set
        End Property

        Public Property SizeDiff As Integer
            Get
                Return _sizeDiff
            End Get
            Set(ByVal value As Integer)
                If _sizeDiff <> value Then
                    _sizeDiff = value
                    OnPropertyChanged("SizeDiff")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Changing IsOversized also notifies IsValid so bindings re-read it.
        ''' </summary>
        Public Property IsOversized As Boolean
            Get
                Return _isOversized
            End Get
            Set(ByVal value As Boolean)
                If value <> _isOversized Then
                    _isOversized = value
                    OnPropertyChanged("IsOversized")
                    OnPropertyChanged("IsValid")
                End If
            End Set
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Loads only once per instance, guarded by _isLoaded; rows get indexes 0 to n-1 in the
        ''' order the package returns entries, and each is wired to the item handlers before being
        ''' added.
        ''' </summary>
        Public Overrides Sub Initialize()
            If Not _isLoaded Then
                Dim vms = New List(Of TSummary)
                Dim entries = GetPackageEntries(_package)
                For i = 0 To entries.Count() - 1
                    Dim entry = entries(i)
                    Dim vm = CreateSummaryViewModel(i, entry, _package.Profile, isNew:=False)
                    AddHandler vm.PropertyChanged, AddressOf OnItemPropertyChanged
                    AddHandler vm.Deleted, AddressOf OnItemDeleted
                    vms.Add(vm)
                Next
                ' Baseline for SizeDiff: entries of sizes 10, 20 and 30 give 60, so adding an
                ' entry of size 15 later gives SizeDiff 15 and IsOversized True.
                _totalLenght = vms.Sum(Function(x) x.EntrySize)
                LoadItems(vms)
                _isLoaded = True
            End If

            ' The base Initialize runs on every call, even when items were already loaded.
            MyBase.Initialize()
        End Sub

        ''' <summary>
        ''' Saving is delegated to each row in turn, over a snapshot of the items.
        ''' </summary>
        Public Sub Save()
            _items.ToList().ForEach(Sub(x) x.Save())
        End Sub

        ''' <summary>
        ''' The new row's index equals the current count, putting it last. Handlers are attached
        ''' before IsDirty is set, so that final assignment reaches OnItemPropertyChanged and raises
        ''' the table's dirty count.
        ''' </summary>
        Protected Sub AddEntry(ByVal entry As TEntry)
            Dim vm = CreateSummaryViewModel(_items.Count, entry, _package.Profile, isNew:=True)
            AddHandler vm.PropertyChanged, AddressOf OnItemPropertyChanged
            AddHandler vm.Deleted, AddressOf OnItemDeleted
            AddItem(vm)
            AddPackageEntry(_package, entry)
            UpdateDataSize()
            vm.IsDirty = True
        End Sub

        ''' <summary>
        ''' Handlers are detached before Dispose so the disposed row cannot call back into the
        ''' table. The index is read before RemoveItem, because the package removal and the shift
        ''' loop both need the old position.
        ''' </summary>
        Protected Sub RemoveEntry(ByVal vm As TSummary)
            RemoveHandler vm.PropertyChanged, AddressOf OnItemPropertyChanged
            RemoveHandler vm.Deleted, AddressOf OnItemDeleted
            vm.Dispose()

            Dim index = _items.ToList().IndexOf(vm)
            RemoveItem(vm)
            RemovePackageEntry(_package, index, vm)

            ' Removing index 1 of four rows leaves the former rows 2 and 3 at positions 1 and 2;
            ' DecreaseIndex brings their Index to match.
            For i = index To _items.Count() - 1
                _items(i).DecreaseIndex()
            Next

            ' Recount because the removed row may have been one of the dirty ones.
            UpdateIsDirty()
            UpdateDataSize()
        End Sub

        ''' <summary>
        ''' Detaches from and disposes every row before base disposal; _items may be Nothing if
        ''' never loaded.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            If _items IsNot Nothing Then
                _items.ToList().ForEach(Sub(x)
                                            RemoveHandler x.PropertyChanged, AddressOf OnItemPropertyChanged
                                            RemoveHandler x.Deleted, AddressOf OnItemDeleted
                                            x.Dispose()
                                        End Sub)
            End If
            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' Raised by a row undoing itself while still new.
        ''' </summary>
        Private Sub OnItemDeleted(ByVal sender As Object, ByVal e As EventArgs)
            Dim vm = CType(sender, TSummary)
            RemoveEntry(vm)
        End Sub

        ''' <summary>
        ''' Only these two property names affect the table-level aggregates; other row changes are
        ''' ignored here.
        ''' </summary>
        Private Sub OnItemPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "IsDirty" Then
                UpdateIsDirty()
            ElseIf e.PropertyName = "EntrySize" Then
                UpdateDataSize()
            End If
        End Sub

        Private Sub UpdateIsDirty()
            IsDirtyCount = _items.Count(Function(x) x.IsDirty)
            IsDirty = IsDirtyCount > 0
        End Sub

        ''' <summary>
        ''' Recomputes the whole sum each time rather than tracking deltas; a result below the
        ''' baseline gives a negative SizeDiff and IsOversized False.
        ''' </summary>
        Private Sub UpdateDataSize()
            _updatedLenght = _items.Sum(Function(x) x.EntrySize)
            SizeDiff = _updatedLenght - _totalLenght
            IsOversized = SizeDiff > 0
        End Sub

    End Class

    ''' <summary>
    ''' Adds dialog-driven creation on top of the table: TCreateDialog collects input and
    ''' CreateEntry turns it into a package entry.
    ''' </summary>
    Public MustInherit Class TableViewModelBase(Of TSummary As TableItemViewModelBase, TEntry, TCreateDialog As {CancellableDialogViewModelBase})
        Inherits TableViewModelBase(Of TSummary, TEntry)

        Protected ReadOnly _dialogService As IPackageDialogService

        Protected MustOverride Function CreateEntryDialogViewModel(ByVal dialogService As IPackageDialogService) As TCreateDialog
        Protected MustOverride Function CreateEntry(ByVal package As IPackageAdapter, ByVal dialog As TCreateDialog, ByVal lastItem As TSummary) As TEntry

        Public Sub New(ByVal package As IPackageAdapter, ByVal dialogService As IPackageDialogService)
            MyBase.New(package)

            If dialogService Is Nothing Then
                Throw New ArgumentNullException("dialogService")
            End If

            _dialogService = dialogService
            _AddItemCommand = New AsyncRelayCommand(AddressOf AddItemCommandExecuteAsync, AddressOf AddItemCommandCanExecute)
        End Sub

        Private _AddItemCommand As ICommand
        Public ReadOnly Property AddItemCommand As ICommand
            Get
                Return _AddItemCommand
            End Get
        End Property

        Private Function AddItemCommandCanExecute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Awaits the dialog, then builds the entry only if not cancelled. The last row is passed
        ''' to CreateEntry, or Nothing when the table is empty; AddEntry then appends it to both the
        ''' rows and the package.
        ''' </summary>
        Private Async Function AddItemCommandExecuteAsync() As System.Threading.Tasks.Task
            Dim vm = CreateEntryDialogViewModel(_dialogService)
            Await _dialogService.ShowDialogAsync(vm)
            If Not vm.IsCancelled Then
                Dim entry = CreateEntry(_package, vm, _items.LastOrDefault())
                AddEntry(entry)
            End If
        End Function

    End Class

End Namespace
