Imports UPK.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GamePatches
Imports UPK.Utils.GameProfiles

Namespace Packages.ObjectCollection
    ''' <summary>
    ''' One object of a package's object tree: its export, the objects whose outer it is (its
    ''' children) and its detail, made when it is first shown. Index is its place in the tree, shown
    ''' flat: an object is visible while its parents are expanded, or while a filter matches it.
    ''' </summary>
    Public Class ObjectSummaryViewModel
        Inherits ViewModelBase

        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _objectAdapter As IObjectAdapter
        Private ReadOnly _dialogService As IPackageDialogService
        Private ReadOnly _gameComponent As IGameComponent
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _isSinglePackage As Boolean
        Private _children As ObjectSummaryViewModel() = {}
        Private _parent As ObjectSummaryViewModel
        Private _detail As Objects.MainViewModel
        Private _isVisible As Boolean
        Private _isExpanded As Boolean
        Private _index As Integer
        Private _level As Integer

        ''' <summary>The row of a new object, whose adapter is not read from the package.</summary>
        Public Sub New(package As IPackageAdapter, value As IObjectAdapter, dialogService As IPackageDialogService, gameComponent As IGameComponent, externalStorageResolver As IExternalStorageResolver, isSinglePackage As Boolean)
            Me.New(package, value?.ExportObject, dialogService, gameComponent, externalStorageResolver, isSinglePackage)
            _objectAdapter = value
        End Sub

        Public Sub New(package As IPackageAdapter, value As IObjectExportAdapter, dialogService As IPackageDialogService, gameComponent As IGameComponent, externalStorageResolver As IExternalStorageResolver, isSinglePackage As Boolean)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            If dialogService Is Nothing Then Throw New ArgumentNullException(NameOf(dialogService))

            _package = package
            ObjectExport = value
            _dialogService = dialogService
            _gameComponent = gameComponent
            _externalStorageResolver = externalStorageResolver
            _isSinglePackage = isSinglePackage
        End Sub

        Public ReadOnly Property ObjectExport As IObjectExportAdapter

        Public ReadOnly Property Name As String
            Get
                Return ObjectExport.ObjectName.ToString()
            End Get
        End Property

        Public ReadOnly Property Type As String
            Get
                Return ObjectExport.ClassName
            End Get
        End Property

        ''' <summary>The object's path through its groups (its object id).</summary>
        Public ReadOnly Property GroupPath As String
            Get
                Return ObjectExport.ObjectId.ToString()
            End Get
        End Property

        ''' <summary>The export table position of the object's outer; Nothing without an outer export.</summary>
        Public ReadOnly Property ParentGroupIndex As Integer?
            Get
                Dim outer = ObjectExport.Value.OuterIndex
                Return If(outer > 0, outer - 1, New Integer?())
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        ''' <summary>The depth in the tree: 0 for an object without a parent.</summary>
        Public ReadOnly Property Level As Integer
            Get
                Return _level
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return _children.Length > 0
            End Get
        End Property

        Public ReadOnly Property IsDirty As Boolean
            Get
                Return _detail IsNot Nothing AndAlso _detail.IsDirty
            End Get
        End Property

        Public Property IsVisible As Boolean
            Get
                Return _isVisible
            End Get
            Set(value As Boolean)
                If value <> _isVisible Then
                    _isVisible = value
                    OnPropertyChanged(NameOf(IsVisible))
                End If
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set(value As Boolean)
                If value <> _isExpanded Then
                    _isExpanded = value
                    OnPropertyChanged(NameOf(IsExpanded))
                End If
            End Set
        End Property

        ''' <summary>The children, sorted as given; each gets this object as its parent.</summary>
        Public Sub Initialize(children As ObjectSummaryViewModel())
            _children = children
            For Each child In children
                child._parent = Me
            Next
            OnPropertyChanged(NameOf(HasChildren))
        End Sub

        ''' <summary>Forgets the children and the parent, before the tree is built again.</summary>
        Public Sub Reset()
            _children = {}
            _parent = Nothing
        End Sub

        ''' <summary>Gives this object lastIndex and its children the next ones, depth first.</summary>
        Public Sub BuildIndex(ByRef lastIndex As Integer)
            _index = lastIndex
            _level = If(_parent Is Nothing, 0, _parent._level + 1)
            lastIndex += 1
            For Each child In _children
                child.BuildIndex(lastIndex)
            Next
            OnPropertyChanged(NameOf(Index))
            OnPropertyChanged(NameOf(Level))
        End Sub

        ''' <summary>While a filter is on, the object is visible when it matches.</summary>
        Public Sub SetFilter(isMatch As Boolean)
            IsVisible = isMatch
        End Sub

        ''' <summary>Without a filter, the object is visible when its parent is visible and expanded.</summary>
        Public Sub ClearFilter()
            IsVisible = _parent Is Nothing OrElse (_parent.IsVisible AndAlso _parent.IsExpanded)
        End Sub

        Public Function GetFirstVisibleParent() As ObjectSummaryViewModel
            Dim parent = _parent
            While parent IsNot Nothing AndAlso Not parent.IsVisible
                parent = parent._parent
            End While
            Return parent
        End Function

        ''' <summary>
        ''' Expands the parents (and, with isExpandingSelf, the object itself) so that it is
        ''' visible; the changes are raised once the tree's visibility is set again.
        ''' </summary>
        Public Sub AutoExpand(isExpandingSelf As Boolean)
            Dim expanded As New List(Of ObjectSummaryViewModel)
            Dim item = If(isExpandingSelf, Me, _parent)
            While item IsNot Nothing
                If Not item._isExpanded Then expanded.Add(item)
                item._isExpanded = True
                item = item._parent
            End While
            Dim root = Me
            While root._parent IsNot Nothing
                root = root._parent
            End While
            root.UpdateVisibility()
            expanded.ForEach(Sub(x) x.OnPropertyChanged(NameOf(IsExpanded)))
        End Sub

        ''' <summary>The detail of the object, made once; an object that cannot be read gets a detail with the error.</summary>
        Public Function CreateDetail() As Objects.MainViewModel
            If _detail Is Nothing Then
                Try
                    _detail = New Objects.MainViewModel(_package, If(_objectAdapter, _package.GetObject(ObjectExport)), _dialogService, _gameComponent, _externalStorageResolver, _isSinglePackage)
                Catch ex As Exception
                    _detail = New Objects.MainViewModel(ObjectExport, _dialogService, ex.Message, _isSinglePackage)
                End Try
                AddHandler _detail.PropertyChanged, AddressOf Detail_PropertyChanged
            End If
            Return _detail
        End Function

        Public Sub ClearDetail()
            If _detail IsNot Nothing Then
                RemoveHandler _detail.PropertyChanged, AddressOf Detail_PropertyChanged
                _detail.Dispose()
                _detail = Nothing
            End If
        End Sub

        ''' <summary>Nothing when the object has no changes.</summary>
        Public Function Save() As ObjectUpdateResult
            Return _detail?.Save()
        End Function

        Public Function GetPackagePatchEntry() As ObjectUpdate
            Return CreateDetail().GetPackagePatchEntry()
        End Function

        Public Sub LoadGamePatch(update As ObjectUpdate, remapper As IReferenceRemapper)
            CreateDetail().LoadGamePatch(update, remapper)
        End Sub

        Protected Overrides Sub OnDispose()
            ClearDetail()
            MyBase.OnDispose()
        End Sub

        Private Sub UpdateVisibility()
            ClearFilter()
            For Each child In _children
                child.UpdateVisibility()
            Next
        End Sub

        Private Sub Detail_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = NameOf(IsDirty) OrElse e.PropertyName = NameOf(Name) Then OnPropertyChanged(e.PropertyName)
        End Sub
    End Class
End Namespace
