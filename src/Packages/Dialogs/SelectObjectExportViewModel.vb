' List of a package's object exports, searchable by object name and narrowed further by a
' class-name filter. The filtering and selection come from FilteredCollectionViewModelBase.
' Changing ClassSearchFilter reruns the base UpdateFilter, which consults GetSubFilteredItems.
Imports UPK.Utils.Adapters
Imports UPK.Presentation

Namespace Packages.Dialogs
  Public Class SelectObjectExportViewModel
    Inherits FilteredCollectionViewModelBase(Of ObjectExportViewModel)

    Public Sub New(package As IPackageAdapter,
                   reference As Integer)
      If package Is Nothing Then
        Throw New ArgumentNullException(NameOf(package))
      End If

      Dim objVms = New List(Of ObjectExportViewModel)()
      For x As Integer = 0 To package.ObjectExports.Count - 1
        objVms.Add(New ObjectExportViewModel(x, package.ObjectExports(x)))
      Next
      LoadItems(objVms)

      ' A positive reference is a 1-based export number, so 3 selects the export at index 2. Zero
      ' or a negative value selects nothing.
      If reference > 0 Then
        SelectedItem = objVms(reference - 1)
      End If
    End Sub

    Public Property ClassSearchFilter As String
      Get
        Return _classSearchFilter
      End Get
      Set(value As String)
        If value = _classSearchFilter Then : Return : End If
        _classSearchFilter = value
        OnPropertyChanged(NameOf(ClassSearchFilter))
        UpdateFilter()
      End Set
    End Property
    Private _classSearchFilter As String

    Protected Overrides Function IsFiltered(item As ObjectExportViewModel, searchFilter As String) As Boolean
      ' Only the item's name is lowered here, so a match ignores case only if searchFilter arrives
      ' lower case.
      Return item.Name.ToLower().Contains(searchFilter)
    End Function

    Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of ObjectExportViewModel)) As IEnumerable(Of ObjectExportViewModel)
      Dim filteredItems As IEnumerable(Of ObjectExportViewModel)

      ' An empty class filter passes every item through unchanged. Otherwise the class name must
      ' contain the filter, ignoring case.
      If String.IsNullOrEmpty(_classSearchFilter) Then
        filteredItems = items
      Else
        filteredItems =
          From item In items
          Where item.ClassName.ToLower().
                Contains(_classSearchFilter.ToLower())
      End If

      Return filteredItems
    End Function
  End Class
End Namespace
