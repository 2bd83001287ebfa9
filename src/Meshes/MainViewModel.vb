Imports System.ComponentModel
Imports UPK.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Meshes
    ''' <summary>
    ''' The detail of one entry of the mesh list: the LODs' 3D preview, the UV maps, the bones of a
    ''' skeletal mesh and, when asked, the packages that export the mesh. Each part is made when
    ''' the view first reads it; HasError follows the parts made so far.
    ''' </summary>
    Public Class MainViewModel
        Inherits ViewModelBase

        Private ReadOnly _mesh As IMeshAdapter
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _gameComponent As IGameComponent
        Private _lods As LODsViewModel
        Private _uvMaps As UVs.MainViewModel
        Private _bones As BonesViewModel

        Public Sub New(name As String, mesh As IMeshAdapter, packages As IEnumerable(Of IPackageAdapter), showPackages As Boolean, externalStorageResolver As IExternalStorageResolver, gameComponent As IGameComponent)
            If mesh Is Nothing Then
                Throw New ArgumentNullException(NameOf(mesh))
            End If
            If packages Is Nothing Then
                Throw New ArgumentNullException(NameOf(packages))
            End If

            _Name = name
            _mesh = mesh
            _PackageNames = packages.Select(Function(x) x.RelativePathFileName).ToArray()
            _ShowPackages = showPackages
            _IsSkeletalMesh = TypeOf mesh Is ISkeletalMeshAdapter
            _externalStorageResolver = externalStorageResolver
            _gameComponent = gameComponent
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property ShowPackages As Boolean
        Public ReadOnly Property PackageNames As IEnumerable(Of String)
        Public ReadOnly Property IsSkeletalMesh As Boolean

        Public ReadOnly Property LODs As LODsViewModel
            Get
                If _lods Is Nothing Then
                    _lods = New LODsViewModel(_mesh, _externalStorageResolver, _gameComponent)
                    Watch(_lods)
                End If
                Return _lods
            End Get
        End Property

        Public ReadOnly Property UVMaps As UVs.MainViewModel
            Get
                If _uvMaps Is Nothing Then
                    _uvMaps = New UVs.MainViewModel(_mesh)
                    Watch(_uvMaps)
                End If
                Return _uvMaps
            End Get
        End Property

        ''' <summary>Nothing for a static mesh.</summary>
        Public ReadOnly Property Bones As BonesViewModel
            Get
                If _bones Is Nothing AndAlso IsSkeletalMesh Then
                    _bones = New BonesViewModel(_mesh)
                    Watch(_bones)
                End If
                Return _bones
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return If(_lods?.HasError, False) OrElse If(_uvMaps?.HasError, False) OrElse If(_bones?.HasError, False)
            End Get
        End Property

        Protected Overrides Sub OnDispose()
            For Each part As ViewModelBase In {_lods, _uvMaps, _bones}
                If part IsNot Nothing Then
                    RemoveHandler part.PropertyChanged, AddressOf Part_PropertyChanged
                    part.Dispose()
                End If
            Next

            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' A part may have failed while it was made, or fail later (the LODs load in the
        ''' background), so HasError is raised now and on each change of the part's error.
        ''' </summary>
        Private Sub Watch(part As ViewModelBase)
            AddHandler part.PropertyChanged, AddressOf Part_PropertyChanged
            OnPropertyChanged(NameOf(HasError))
        End Sub

        Private Sub Part_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = NameOf(HasError) OrElse e.PropertyName = "ErrorMessage" Then
                OnPropertyChanged(NameOf(HasError))
            End If
        End Sub
    End Class
End Namespace
