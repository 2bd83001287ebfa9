' Represents one mesh entry in the collection list and builds, caches and releases its detail view
' model. GetDetail creates the detail from the first package on its first call and listens to it,
' so HasError follows the live detail. ClearDetail keeps the last error flag, stops listening and
' disposes the detail, and OnDispose runs the same cleanup.
Imports System.ComponentModel
Imports PropertyChanged
Imports UPK.Explorer.Meshes
Imports UPK.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace TextureCollections
    Public Class MeshSummaryViewModel
        Inherits ViewModelBase

        Private ReadOnly _id As String
        Private ReadOnly _name As String
        Private ReadOnly _packages As IEnumerable(Of IPackageAdapter)
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _gameComponent As IGameComponent
        Private _detail As Meshes.MainViewModel
        ''' <summary>
        ''' Holds the error flag of the last released detail, so the list can still show it after
        ''' the detail is gone.
        ''' </summary>
        Private _hasError As Boolean

        Public Sub New(id As String, packages As IEnumerable(Of IPackageAdapter), isStaticMesh As Boolean, isGroupedByObjectId As Boolean, externalStorageResolver As IExternalStorageResolver, gameComponent As IGameComponent)
            _id = id

            If isGroupedByObjectId Then
                _name = _id
            Else
                ' Matches the key GetKey builds when not grouping; First throws if packages is
                ' empty.
                _name = $"{packages.First.RelativePathFileName}\{_id}"
            End If
            _packages = packages
            _gameComponent = gameComponent
            Me.IsStaticMesh = isStaticMesh
            _externalStorageResolver = externalStorageResolver
        End Sub

        Public ReadOnly Property Id As String
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                ' Without a live detail this is the stored flag, which is False until a detail has
                ' been created and released.
                If _detail Is Nothing Then
                    Return _hasError
                Else
                    Return _detail.HasError
                End If
            End Get
        End Property

        <DoNotNotify>
        Public Property IsStaticMesh As Boolean

        ''' <summary>
        ''' showPackages only takes effect when the detail is first built; later calls return the
        ''' cached detail unchanged.
        ''' </summary>
        Public Function GetDetail(showPackages As Boolean) As Meshes.MainViewModel
            If _detail Is Nothing Then
                ' Finds the export in the first package whose object id text equals _id and whose
                ' class fits the mesh kind; First throws if none matches.
                Dim meshObject = _packages.
                    First.
                    ObjectExports.
                    First(Function(x) x.ObjectId.ToString = _id AndAlso If(IsStaticMesh, x.ClassName = UConstants.StaticMesh, UConstants.SkeletalMeshClasses.Contains(x.ClassName)))
                Dim mesh = CType(_packages.First.GetObject(meshObject), IMeshAdapter)
                _detail = New Meshes.MainViewModel(_name, mesh, _packages, showPackages, _externalStorageResolver, _gameComponent)
                AddHandler _detail.PropertyChanged, AddressOf OnDetailPropertyChanged
            End If
            Return _detail
        End Function

        Public Sub ClearDetail()
            If _detail IsNot Nothing Then
                ' The flag is stored before disposal so HasError keeps its value afterwards.
                _hasError = _detail.HasError
                ' The handler is removed before Dispose so the released detail no longer raises
                ' HasError changes on this item.
                RemoveHandler _detail.PropertyChanged, AddressOf OnDetailPropertyChanged
                _detail.Dispose()
                _detail = Nothing
            End If
        End Sub

        Protected Overrides Sub OnDispose()
            ClearDetail()
            MyBase.OnDispose()
        End Sub

        Private Sub OnDetailPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = NameOf(HasError) Then
                OnPropertyChanged(NameOf(HasError))
            End If
        End Sub
    End Class
End Namespace
