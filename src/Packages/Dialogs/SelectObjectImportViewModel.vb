' List of a package's object imports, searchable by object name and narrowed further by separate
' package-name and type-name filters. FilteredCollectionViewModelBase supplies the filtering and
' selection. Each filter setter reruns UpdateFilter, which calls GetSubFilteredItems. That method
' applies the type filter first and the package filter second, so a row must pass both.
Imports UPK.Utils.Adapters
Imports UPK.Presentation

Namespace Packages.Dialogs
  Public Class SelectObjectImportViewModel
    Inherits FilteredCollectionViewModelBase(Of ObjectImportViewModel)

    Private ReadOnly _package As IPackageAdapter
    Public Sub New(package As IPackageAdapter,
                   reference As Integer)
      If package Is Nothing Then
        Throw New ArgumentNullException(NameOf(package))
      End If

      _package = package

      Dim objVms = New List(Of ObjectImportViewModel)()
      For x As Integer = 0 To _package.ObjectImports.Count - 1
        objVms.Add(New ObjectImportViewModel(x, _package.ObjectImports(x)))
      Next
      LoadItems(objVms)

      ' A negative reference encodes an import as -(index + 1): -1 selects import 0 and -3 selects
      ' import 2. Zero or a positive value selects nothing.
      If reference < 0 Then
        SelectedItem = objVms(-reference - 1)
      End If
    End Sub

    Public Property PackageSearchFilter As String
      Get
        Return _packageSearchFilter
      End Get
      Set(value As String)
        If value = _packageSearchFilter Then : Return : End If
        _packageSearchFilter = value
        OnPropertyChanged(NameOf(PackageSearchFilter))
        UpdateFilter()
      End Set
    End Property
    Private _packageSearchFilter As String

    Public Property TypeSearchFilter As String
      Get
        Return _typeSearchFilter
      End Get
      Set(value As String)
        If value = _typeSearchFilter Then : Return : End If
        _typeSearchFilter = value
        OnPropertyChanged(NameOf(TypeSearchFilter))
        UpdateFilter()
      End Set
    End Property
    Private _typeSearchFilter As String

    ''' <summary>
    ''' The item name is lowered but searchFilter is used as passed, so a match ignores case only if
    ''' the filter arrives lower case.
    ''' </summary>
    Protected Overrides Function IsFiltered(item As ObjectImportViewModel, searchFilter As String) As Boolean
      Return item.Name.ToLower().Contains(searchFilter)
    End Function

    Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of ObjectImportViewModel)) As IEnumerable(Of ObjectImportViewModel)
      Dim filteredItems As IEnumerable(Of ObjectImportViewModel)

      ' With no package filter, the result is just the type-filtered set.
      If String.IsNullOrEmpty(_packageSearchFilter) Then
        filteredItems = GetTypeSubFilteredItems(items)
      Else
        filteredItems =
          From item In GetTypeSubFilteredItems(items)
          Where item.PackageName.ToLower().
                    Contains(_packageSearchFilter.ToLower())
      End If

      Return filteredItems
    End Function

    Private Function GetTypeSubFilteredItems(items As IEnumerable(Of ObjectImportViewModel)) As IEnumerable(Of ObjectImportViewModel)
      Dim filteredItems As IEnumerable(Of ObjectImportViewModel)

      If String.IsNullOrEmpty(_typeSearchFilter) Then
        ' With no type filter, every item passes, copied to an array.
        filteredItems = items.ToArray()
      Else
        ' The type name must contain the filter, ignoring case.
        filteredItems =
          From item In items
          Where item.TypeName.ToLower().
                Contains(_typeSearchFilter.ToLower())
      End If

      Return filteredItems
    End Function
  End Class
End Namespace
