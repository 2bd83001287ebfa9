' Filterable list of the object exports in a package, each wrapped in a MainViewModel, with
' package-wide dirty tracking and saving. Initialize loads the list on its first call and reports
' progress through the busyness service; later calls run only the base initialization. Each loaded
' item is watched for IsDirty changes, which keep IsDirtyCount and IsDirty current. Save writes
' the dirty objects and reports how much each object's calculated data size changed. Type and
' property filters narrow the items beyond the base name filter.
Imports System.ComponentModel
Imports UPK.Explorer.Packages.Objects
Imports UPK.Explorer.Services
Imports UPK.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects

Namespace Packages
    Public Class ObjectsViewModel
        Inherits FilteredCollectionViewModelBase(Of MainViewModel)

        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _dialogService As IPackageDialogService

        Public Sub New(package As IPackageAdapter, dialogService As IPackageDialogService)
            If package Is Nothing Then
                Throw New ArgumentNullException(NameOf(package))
            End If

            If dialogService Is Nothing Then
                Throw New ArgumentNullException(NameOf(dialogService))
            End If

            _package = package
            _dialogService = dialogService
        End Sub

        ''' <summary>
        ''' The value is read live from the busyness service rather than stored, so Initialize
        ''' raises PropertyChanged for it whenever it changes the busy state.
        ''' </summary>
        Public ReadOnly Property IsBusy As Boolean
            Get
                Return Busyness.IsBusy
            End Get
        End Property

        Private _typeSearchFilter As String
        Public Property TypeSearchFilter As String
            Get
                Return _typeSearchFilter
            End Get
            Set(value As String)
                If value = _typeSearchFilter Then
                    Return
                End If

                _typeSearchFilter = value
                OnPropertyChanged(NameOf(TypeSearchFilter))

                ' Changing the type filter reapplies filtering immediately; GetSubFilteredItems
                ' applies it.
                UpdateFilter()
            End Set
        End Property

        Private _propertiesSearchFilter As String
        Public Property PropertiesSearchFilter As String
            Get
                Return _propertiesSearchFilter
            End Get
            Set(value As String)
                If value = _propertiesSearchFilter Then
                    Return
                End If

                _propertiesSearchFilter = value
                OnPropertyChanged(NameOf(PropertiesSearchFilter))

                ' Changing the properties filter reapplies filtering immediately, in the same way
                ' as the type filter.
                UpdateFilter()
            End Set
        End Property

        Private _isDirty As Boolean
        Public Property IsDirty As Boolean
            Get
                Return _isDirty
            End Get
            Set(value As Boolean)
                If value = _isDirty Then
                    Return
                End If

                _isDirty = value
                OnPropertyChanged(NameOf(IsDirty))
            End Set
        End Property

        ''' <summary>
        ''' Number of loaded items whose IsDirty is set, recounted from all items on every item
        ''' change.
        ''' </summary>
        Private _isDirtyCount As Integer
        Public Property IsDirtyCount As Integer
            Get
                Return _isDirtyCount
            End Get
            Set(value As Integer)
                If value = _isDirtyCount Then
                    Return
                End If

                _isDirtyCount = value
                OnPropertyChanged(NameOf(IsDirtyCount))
            End Set
        End Property

        ''' <summary>
        ''' Guards Initialize so the exports are loaded and wrapped only once.
        ''' </summary>
        Private _isLoaded As Boolean

        Public Overrides Sub Initialize()
            If Not _isLoaded Then
                Dim objectExports = _package.ObjectExports
                Dim objectExportsCount = _package.ObjectExports.Count
                ' Limits progress updates to about 400. Example: 10,000 exports give a step of 25,
                ' so every 25th item reports progress. Below 600 exports, the rounded quotient is
                ' 0 or 1, and Math.Max makes the step 1.
                Dim step_ = Math.Max(1, CInt(objectExportsCount / 400))

                Busyness.SetBusyness("Loading objects...", objectExportsCount)
                OnPropertyChanged(NameOf(IsBusy))

                Dim objects As New List(Of MainViewModel)

                For i = 0 To objectExportsCount - 1
                    Dim objectExport = objectExports(i)
                    Dim newItem As MainViewModel
                    ' A failure while reading one export does not stop loading; that export is
                    ' still listed, built from the error message.
                    Try
                        Dim object_ = _package.GetObject(objectExport)
                        newItem = New MainViewModel(object_, _dialogService)
                    Catch ex As Exception
                        newItem = New MainViewModel(objectExport, ex.Message)
                    End Try

                    AddHandler newItem.PropertyChanged, AddressOf OnObjectPropertyChanged
                    objects.Add(newItem)

                    ' i + 1 is the number of items processed so far, so the first item reports 1.
                    If i Mod step_ = 0 Then
                        Busyness.SetProgress(i + 1)
                    End If
                Next

                ' Items reach the base only after the whole loop, so filtering starts with the
                ' complete list.
                LoadItems(objects)
                Busyness.SetIdleness()
                OnPropertyChanged(NameOf(IsBusy))

                _isLoaded = True
            End If

            MyBase.Initialize()
        End Sub

        Public Function Save() As IEnumerable(Of DirtyObject)
            Dim dirtyObjects As New List(Of DirtyObject)

            ' ToArray fixes the set of items to save before any Save runs, and items without an
            ' object adapter are skipped.
            Dim items = _items.Where(Function(x) x.IsDirty AndAlso x.ObjectAdapter IsNot Nothing).ToArray()
            For Each item In items
                ' The size is measured with the same profile before and after Save. Example: 120
                ' before and 132 after gives a sizeDiff of 12.
                Dim oldSize = item.ObjectAdapter.GetCalculatedLocalDataSize(_package.Profile)

                item.Save()

                Dim sizeDiff = CInt(item.ObjectAdapter.GetCalculatedLocalDataSize(_package.Profile) - oldSize)
                dirtyObjects.Add(New DirtyObject(item.ObjectAdapter, sizeDiff))
            Next

            Return dirtyObjects
        End Function

        Protected Overrides Sub OnDispose()
            ' Handlers are removed before disposal, so disposed items no longer call back into
            ' this list.
            If _items IsNot Nothing Then
                _items.ToList().ForEach(Sub(x)
                                            RemoveHandler x.PropertyChanged, AddressOf OnObjectPropertyChanged
                                            x.Dispose()
                                        End Sub)
            End If

            MyBase.OnDispose()
        End Sub

        Protected Overrides Function IsFiltered(item As MainViewModel, searchFilter As String) As Boolean
            ' Case-insensitive substring match: both sides are lower-cased, and an empty filter
            ' matches every name.
            Return item.Name.ToLower().Contains(searchFilter.ToLower())
        End Function

        Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of MainViewModel)) As IEnumerable(Of MainViewModel)
            ' These filters stack on the base name filter; a null or empty filter leaves the items
            ' unchanged.
            If Not String.IsNullOrEmpty(_typeSearchFilter) Then
                items = items.Where(Function(x) x.Type.ToLower().Contains(_typeSearchFilter.ToLower())).ToArray()
            End If

            If Not String.IsNullOrEmpty(_propertiesSearchFilter) Then
                items = items.Where(Function(x) x.HasFilteredProperty(_propertiesSearchFilter)).ToArray()
            End If

            Return items
        End Function

        ''' <summary>
        ''' The service is looked up through the service locator on every access and is not cached.
        ''' </summary>
        Private ReadOnly Property Busyness As IBusynessService
            Get
                Return ServiceLocator.Instance.GetService(Of IBusynessService)()
            End Get
        End Property

        Private Sub OnObjectPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName <> NameOf(MainViewModel.IsDirty) Then
                Return
            End If

            ' The count is recomputed over all items on each IsDirty change rather than
            ' incremented, so repeated notifications cannot skew it.
            IsDirtyCount = _items.Count(Function(x) x.IsDirty)
            IsDirty = IsDirtyCount > 0
        End Sub
    End Class
End Namespace
