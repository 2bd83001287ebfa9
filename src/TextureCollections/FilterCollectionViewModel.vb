' Builds grouped checkbox filters over one shared set of textures, grouped by texture type, by
' pixel format or by storage name. Each shared factory creates an instance and makes filters for
' it with CreateFilter. For each group it adds a title followed by that group's filters to Items,
' and registers the filters so that a change to IsChecked raises Updated. IsFiltered and
' UpdateFilteredCount pass their work on to the registered filters. Disposal unhooks and disposes
' the filters and items and sets both lists to Nothing.
Imports UPK.Explorer.Textures
Imports UPK.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Adapters.Objects.Textures
Imports System.ComponentModel

Namespace TextureCollections
Public Class FilterCollectionViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Every filter made by CreateFilter gets this same sequence reference.
    ''' </summary>
    Private _textures As IEnumerable(Of IFilteredTexture)
    ''' <summary>
    ''' Filters registered through AddFilter, in the order added. IsFiltered and UpdateFilteredCount
    ''' use them, and disposal unhooks them.
    ''' </summary>
    Private _filters As List(Of FilterViewModel) = New List(Of FilterViewModel)()
    ''' <summary>
    ''' Display order for Items: titles and filters in the order added. Each title comes just before
    ''' the filters it heads.
    ''' </summary>
    Private _items As List(Of ViewModelBase) = New List(Of ViewModelBase)()

    Public Sub New(textures As IEnumerable(Of IFilteredTexture))
        If textures Is Nothing Then
            Throw New ArgumentNullException(NameOf(textures))
        End If

        _textures = textures
    End Sub

    Public Event Updated As EventHandler

    ''' <summary>
    ''' Returns the live list, so entries added later show up here. After disposal it returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property Items As IEnumerable(Of ViewModelBase)
        Get
            Return _items
        End Get
    End Property

    ''' <summary>
    ''' Stops at the first filter that reports the texture as filtered. With no filters registered
    ''' the result is False.
    ''' </summary>
    Public Function IsFiltered(ByVal vm As IFilteredTexture) As Boolean
        Return _filters.Any(Function(x) x.IsFiltered(vm))
    End Function

    ''' <summary>
    ''' Passes the same texture set to every registered filter so each can recount itself.
    ''' </summary>
    Public Sub UpdateFilteredCount(ByVal filteredTextures As IEnumerable(Of IFilteredTexture))
        _filters.ForEach(Sub(x) x.UpdateFilteredCount(filteredTextures))
    End Sub

    ''' <summary>
    ''' Makes one filter for each distinct TextureType among the textures, sorted by enum value. If
    ''' allTextures is empty, a "Type" title with no filters is still added.
    ''' </summary>
    Public Shared Function CreateTypeFilter(ByVal gameComponent As IGameComponent, ByVal allTextures As IEnumerable(Of IFilteredTexture)) As FilterCollectionViewModel
        Dim textureTypes = allTextures.
                Select(Function(x) x.TextureType).
                Distinct().
                OrderBy(Function(x) x).
                ToArray()

        Dim vm = New FilterCollectionViewModel(allTextures)
        Dim filters = New List(Of FilterViewModel)()
        For Each item In textureTypes
            Dim defaultChecked = True
            Dim itemFilterType = FilterType.Default
            ' For example, textures of types MegaTexture and VirtualTexture give two filters, both
            ' unchecked and marked as Errors. Every other type starts checked with the default
            ' type.
            If item = TextureType.MegaTexture OrElse
                item = TextureType.VirtualTexture Then

                defaultChecked = False
                itemFilterType = FilterType.Errors
            End If
            ' Each lambda captures the value of its own iteration, so each filter matches only its
            ' own type.
            filters.Add(vm.CreateFilter(item.ToString(),
                Function(x) x.TextureType = item,
                defaultChecked,
                itemFilterType))
        Next
        vm.AddTitle("Type", filters)
        vm.AddFilters(filters)
        Return vm
    End Function

    ''' <summary>
    ''' Walks the UPixelFormat values in the order Enum.GetValues returns them. A known format gets
    ''' a checked filter only if some texture uses it.
    ''' </summary>
    Public Shared Function CreatePixelFormatFilter(ByVal gameComponent As IGameComponent, ByVal allTextures As IEnumerable(Of IFilteredTexture)) As FilterCollectionViewModel
        Dim allFormats = [Enum].GetValues(GetType(UPixelFormat)).
                        OfType(Of UPixelFormat)().
                        ToArray()

        Dim vm = New FilterCollectionViewModel(allTextures)
        Dim filters = New List(Of FilterViewModel)()
        For Each item In allFormats
            ' Unknown is not shown as one filter. Instead it becomes one unchecked NotSupported
            ' filter for each distinct PixelFormatName among the unknown-format textures, sorted
            ' by name and placed where Unknown falls in the enum order.
            If item = UPixelFormat.Unknown Then
                Dim pixelNames = allTextures.
                    Where(Function(x) x.PixelFormat = UPixelFormat.Unknown).
                    Select(Function(x) x.PixelFormatName).
                    Distinct().
                    OrderBy(Function(x) x).
                    ToArray()

                For Each pixelName In pixelNames
                    filters.Add(vm.CreateFilter(pixelName,
                        Function(x) x.PixelFormatName = pixelName,
                        False,
                        FilterType.NotSupported))
                Next
            Else
                If allTextures.Any(Function(x) x.PixelFormat = item) Then
                    filters.Add(vm.CreateFilter(item.ToString(),
                        Function(x) x.PixelFormat = item,
                        True,
                        FilterType.Default))
                End If
            End If

        Next
        vm.AddTitle("Pixel format", filters)
        vm.AddFilters(filters)
        Return vm
    End Function

    ''' <summary>
    ''' A DLC component gets two storage groups: the game's main textures and the DLC's own
    ''' textures. Any other component gets a single "Storage" group. A "Missing Storage" group
    ''' always comes last. AddStorageFilters skips any group that matches no textures.
    ''' </summary>
    Public Shared Function CreateStorageFilter(ByVal gameComponent As IGameComponent, ByVal allTextures As IEnumerable(Of IFilteredTexture)) As FilterCollectionViewModel
        Dim vm = New FilterCollectionViewModel(allTextures)
        Dim mainGameFilter As Func(Of IFilteredTexture, Boolean) = Nothing
        Dim dlcFilter As Func(Of IFilteredTexture, Boolean) = Nothing
        If gameComponent.IsDLC Then
            mainGameFilter = Function(x) Not x.IsMissingStorage AndAlso
                    x.IsMainGame

            dlcFilter = Function(x) Not x.IsMissingStorage AndAlso
                    Not x.IsMainGame

            ' Not IsDLC is False on this branch, so the main-game storages start unchecked. The
            ' next call passes True, so the DLC's own storages start checked.
            AddStorageFilters(vm, $"Storage: {gameComponent.Game.DisplayName}", allTextures, mainGameFilter, Not gameComponent.IsDLC)
            AddStorageFilters(vm, $"Storage: {gameComponent.DisplayName}", allTextures, dlcFilter, gameComponent.IsDLC)
        Else
            mainGameFilter = Function(x) Not x.IsMissingStorage AndAlso
                x.IsMainGame
            AddStorageFilters(vm, "Storage", allTextures, mainGameFilter, Not gameComponent.IsDLC)
        End If

        Dim missingStorageFilter As Func(Of IFilteredTexture, Boolean) = Function(x) x.IsMissingStorage
        ' Missing-storage entries start unchecked and are marked as Errors.
        AddStorageFilters(vm, "Missing Storage", allTextures, missingStorageFilter, False, filterType:=FilterType.Errors)

        Return vm
    End Function

    ''' <summary>
    ''' Handlers are removed before Dispose so that disposed filters no longer raise Updated through
    ''' this instance.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        If _filters IsNot Nothing Then
            _filters.ForEach(
                Sub(x)
                    RemoveHandler x.PropertyChanged, AddressOf OnFilterPropertyChanged
                    x.Dispose()
                End Sub)
            _filters = Nothing
        End If

        If _items IsNot Nothing Then
            _items.ToList().ForEach(Sub(x) x.Dispose())
            _items = Nothing
        End If

        _textures = Nothing
        MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Builds one group: a filter for each distinct TFC name among the textures accepted by filter.
    ''' Known special storage names come first, in a fixed order, and the other names follow sorted.
    ''' </summary>
    Private Shared Sub AddStorageFilters(ByVal vm As FilterCollectionViewModel,
                                         ByVal title As String,
                                         ByVal allTextures As IEnumerable(Of IFilteredTexture),
                                         ByVal filter As Func(Of IFilteredTexture, Boolean),
                                         ByVal isDefaultChecked As Boolean,
                                         Optional ByVal filterType As FilterType = FilterType.Default)

        ' Sorting happens before Distinct, and the result keeps the sorted order. If no texture
        ' passes, the method returns before adding a title.
        Dim items = allTextures.
            Where(filter).
            Select(Function(x) x.TFC).
            OrderBy(Function(x) x).
            Distinct().
            ToArray()
        If Not items.Any() Then
            Return
        End If

        Dim filters = New List(Of FilterViewModel)()
        ' Except removes the name so the final loop does not add it again. Each special filter
        ' also ANDs in the group predicate, so a storage name found in both the main and DLC
        ' groups only matches textures of its own group.
        If items.Contains(UConstants.LocalStorageName) Then
            items = items.Except({UConstants.LocalStorageName}).ToArray()
            filters.Add(vm.CreateFilter(UConstants.LocalStorageName,
                Function(x) x.TFC = UConstants.LocalStorageName AndAlso
                    filter(x),
                    isDefaultChecked,
                    filterType))
        End If

        If items.Contains(UConstants.LocalSeparateDataStorageName) Then
            items = items.Except({UConstants.LocalSeparateDataStorageName}).ToArray()
            filters.Add(vm.CreateFilter(UConstants.LocalSeparateDataStorageName,
                Function(x) x.TFC = UConstants.LocalSeparateDataStorageName AndAlso
                    filter(x),
                    isDefaultChecked,
                    filterType))
        End If

        If items.Contains(UConstants.LocalCompressedStorageName) Then
            items = items.Except({UConstants.LocalCompressedStorageName}).ToArray()
            filters.Add(vm.CreateFilter(UConstants.LocalCompressedStorageName,
                Function(x) x.TFC = UConstants.LocalCompressedStorageName AndAlso
                    filter(x),
                    isDefaultChecked,
                    filterType))
        End If

        If items.Contains(UConstants.LocalStorageAsExternalPackageName) Then
            items = items.Except({UConstants.LocalStorageAsExternalPackageName}).ToArray()
            filters.Add(vm.CreateFilter(UConstants.LocalStorageAsExternalPackageName,
                Function(x) x.TFC = UConstants.LocalStorageAsExternalPackageName AndAlso
                    filter(x),
                    isDefaultChecked,
                    filterType))
        End If

        ' Storage names for missing or empty mipmaps start unchecked and are marked NotSupported,
        ' whatever the group's defaults are.
        If items.Contains(UConstants.NoMipmapStorageName) Then
            items = items.Except({UConstants.NoMipmapStorageName}).ToArray()
            filters.Add(vm.CreateFilter(UConstants.NoMipmapStorageName,
                Function(x) x.TFC = UConstants.NoMipmapStorageName AndAlso
                    filter(x),
                    False,
                    FilterType.NotSupported))
        End If

        If items.Contains(UConstants.EmptyMipmapStorageName) Then
            items = items.Except({UConstants.EmptyMipmapStorageName}).ToArray()
            filters.Add(vm.CreateFilter(UConstants.EmptyMipmapStorageName,
                Function(x) x.TFC = UConstants.EmptyMipmapStorageName AndAlso
                    filter(x),
                    False,
                    FilterType.NotSupported))
        End If

        ' Mipmap errors also start unchecked, but are marked as Errors.
        If items.Contains(UConstants.MipmapErrorStorageName) Then
            items = items.Except({UConstants.MipmapErrorStorageName}).ToArray()
            filters.Add(vm.CreateFilter(UConstants.MipmapErrorStorageName,
                Function(x) x.TFC = UConstants.MipmapErrorStorageName AndAlso
                    filter(x),
                    False,
                    FilterType.Errors))
        End If

        ' Ordinary storage names follow the special ones in sorted order, using the group's
        ' checked default and filter type.
        For Each item In items
            filters.Add(vm.CreateFilter(item,
                Function(x) x.TFC = item AndAlso
                    filter(x),
                    isDefaultChecked,
                    filterType))
        Next

        ' The title goes in before its filters so it comes first in Items. The title also holds
        ' the same filter list.
        vm.AddTitle(title, filters)
        vm.AddFilters(filters)
    End Sub

    Private Sub AddTitle(ByVal name As String, ByVal filters As IEnumerable(Of FilterViewModel))
        ' Only the first title added to this collection is created with isFirst set to True.
        Dim isFirst = _items.OfType(Of FilterTitleViewModel)().Count() = 0
        _items.Add(New FilterTitleViewModel(name, filters, isFirst))
    End Sub

    ''' <summary>
    ''' Binds the filter to this instance's _textures, so it must be called on the collection that
    ''' will own the filter.
    ''' </summary>
    Private Function CreateFilter(ByVal name As String,
                                  ByVal filter As Func(Of IFilteredTexture, Boolean),
                                  ByVal isDefaultChecked As Boolean,
                                  Optional ByVal filterType As FilterType = FilterType.Default) As FilterViewModel
        Return New FilterViewModel(name, _textures, filter, isDefaultChecked, filterType)
    End Function

    Private Sub AddFilters(ByVal filters As IEnumerable(Of FilterViewModel))
        For Each item In filters
            AddFilter(item)
        Next
    End Sub

    ''' <summary>
    ''' Hooking PropertyChanged here is what turns checkbox changes into Updated. Filters are added
    ''' to both lists, so they appear in Items and are also checked by IsFiltered.
    ''' </summary>
    Private Sub AddFilter(ByVal vm As FilterViewModel)
        AddHandler vm.PropertyChanged, AddressOf OnFilterPropertyChanged
        _filters.Add(vm)
        _items.Add(vm)
    End Sub

    Private Sub OnFilterPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Changes to other properties are ignored, so listeners are only told when a filter is
        ' checked or unchecked.
        If e.PropertyName = "IsChecked" Then
            RaiseEvent Updated(Me, EventArgs.Empty)
        End If
    End Sub

End Class
End Namespace
