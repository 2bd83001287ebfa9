' Stand-in for the maker's UPK.Presentation library: written from the calls in src (see README).

''' <summary>
''' A list with a text search: Items holds the loaded items that pass the search filter and the
''' subclass's own filters; the selected item is kept as long as it stays visible.
''' </summary>
Public MustInherit Class FilteredCollectionViewModelBase(Of TItem)
    Inherits ViewModelBase

    ''' <summary>
    ''' Every loaded item; Nothing before the first load. A sequence, so that Count(predicate) is
    ''' LINQ's and _items(i) is the item at i.
    ''' </summary>
    Protected _items As IEnumerable(Of TItem)

    Private _filteredItems As IEnumerable(Of TItem) = Array.Empty(Of TItem)()
    Private _searchFilter As String
    Private _selectedItem As TItem

    Public ReadOnly Property Items As IEnumerable(Of TItem)
        Get
            Return _filteredItems
        End Get
    End Property

    Public Property SearchFilter As String
        Get
            Return _searchFilter
        End Get
        Set(value As String)
            If value = _searchFilter Then Return
            _searchFilter = value
            OnPropertyChanged(NameOf(SearchFilter))
            UpdateFilter()
        End Set
    End Property

    Public Property SelectedItem As TItem
        Get
            Return _selectedItem
        End Get
        Set(value As TItem)
            If Equals(value, _selectedItem) Then Return
            _selectedItem = value
            OnSelectedItemChanged()
            OnPropertyChanged(NameOf(SelectedItem))
        End Set
    End Property

    Public Overridable Sub Initialize()
    End Sub

    ''' <summary>
    ''' True when the item matches the search text; called only with a non-empty text, in lower case.
    ''' </summary>
    Protected MustOverride Function IsFiltered(item As TItem, searchFilter As String) As Boolean

    ''' <summary>
    ''' Applies the subclass's own filters to the items that passed the search; Nothing stays
    ''' Nothing.
    ''' </summary>
    Protected Overridable Function GetSubFilteredItems(items As IEnumerable(Of TItem)) As IEnumerable(Of TItem)
        Return items
    End Function

    Protected Overridable Function GetSubFilteredItems(items As IEnumerable(Of TItem), isFiltering As Boolean) As IEnumerable(Of TItem)
        Return GetSubFilteredItems(items)
    End Function

    Protected Overridable Sub OnSelectedItemChanged()
    End Sub

    Protected Sub LoadItems(items As IEnumerable(Of TItem))
        _items = If(items Is Nothing, Nothing, items.ToList())
        UpdateFilter()
    End Sub

    Protected Sub RefreshItems(items As IEnumerable(Of TItem))
        LoadItems(items)
    End Sub

    Protected Sub AddItem(item As TItem)
        _items = If(_items, Array.Empty(Of TItem)()).Concat({item}).ToList()
        UpdateFilter()
    End Sub

    Protected Sub RemoveItem(item As TItem)
        If _items Is Nothing Then Return
        Dim items = _items.ToList()
        items.Remove(item)
        _items = items
        UpdateFilter()
    End Sub

    ''' <summary>
    ''' Rebuilds Items; a selection that no longer passes the filters is cleared.
    ''' </summary>
    Protected Sub UpdateFilter()
        Dim isFiltering = Not String.IsNullOrEmpty(_searchFilter)
        Dim search = _searchFilter?.ToLower()
        Dim searched = If(_items Is Nothing OrElse Not isFiltering, _items, _items.Where(Function(x) IsFiltered(x, search)))
        _filteredItems = If(GetSubFilteredItems(searched, isFiltering)?.ToArray(), Array.Empty(Of TItem)())
        OnPropertyChanged(NameOf(Items))
        If _selectedItem IsNot Nothing AndAlso Not _filteredItems.Contains(_selectedItem) Then SelectedItem = Nothing
    End Sub

    Protected Overrides Sub OnDispose()
        _items = Nothing
        _filteredItems = Array.Empty(Of TItem)()
        MyBase.OnDispose()
    End Sub

End Class

''' <summary>
''' A filtered list whose selected item is shown in a Detail view model, created when the item is
''' selected and released when the selection moves on.
''' </summary>
Public MustInherit Class FilteredCollectionViewModelBase(Of TItem, TDetail)
    Inherits FilteredCollectionViewModelBase(Of TItem)

    Private _detail As TDetail

    Public ReadOnly Property Detail As TDetail
        Get
            Return _detail
        End Get
    End Property

    Protected MustOverride Function CreateDetail(item As TItem) As TDetail

    ''' <summary>
    ''' Releases a detail that is no longer shown; by default it is disposed.
    ''' </summary>
    Protected Overridable Sub DisposeDetail(detail As TDetail)
        TryCast(detail, IDisposable)?.Dispose()
    End Sub

    Protected Overrides Sub OnSelectedItemChanged()
        Dim old = _detail
        _detail = If(SelectedItem Is Nothing, Nothing, CreateDetail(SelectedItem))
        If old IsNot Nothing Then DisposeDetail(old)
        OnPropertyChanged(NameOf(Detail))
    End Sub

    Protected Overrides Sub OnDispose()
        If _detail IsNot Nothing Then DisposeDetail(_detail)
        _detail = Nothing
        MyBase.OnDispose()
    End Sub

End Class
