Imports UPK.Explorer.Repositories
Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Services
''' <summary>
''' Loads the texture repository of a game component's packages, package by package with the
''' busy bar's progress. The caller sets the busy bar back to idle.
''' </summary>
Public Class TextureRepositoryProvider
    Implements ITextureRepositoryProvider

    ''' <summary>
    ''' Stored as given and enumerated only once, by the ToArray call in Load.
    ''' </summary>
    Private ReadOnly _packages As IEnumerable(Of IPackageAdapter)
    Private ReadOnly _gameComponent As IGameComponent
    Private ReadOnly _resolver As IExternalStorageResolver
    Private ReadOnly _checkMode As DuplicateIdCheckMode

    Public Sub New(packages As IEnumerable(Of IPackageAdapter), gameComponent As IGameComponent, resolver As IExternalStorageResolver, checkMode As DuplicateIdCheckMode)
        If packages Is Nothing Then Throw New ArgumentNullException(NameOf(packages))
        If gameComponent Is Nothing Then Throw New ArgumentNullException(NameOf(gameComponent))
        If resolver Is Nothing Then Throw New ArgumentNullException(NameOf(resolver))

        _packages = packages
        _gameComponent = gameComponent
        _resolver = resolver
        _checkMode = checkMode
    End Sub

    ''' <summary>
    ''' The provider of a repository that is already loaded.
    ''' </summary>
    Public Sub New(textureRepository As ITextureRepository)
        If textureRepository Is Nothing Then Throw New ArgumentNullException(NameOf(textureRepository))

        ' Only the repository is set here, so IsLoaded is True from the start.
        _TextureRepository = textureRepository
    End Sub

    Public ReadOnly Property IsLoaded As Boolean Implements ITextureRepositoryProvider.IsLoaded
        Get
            Return _TextureRepository IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property TextureRepository As ITextureRepository Implements ITextureRepositoryProvider.TextureRepository

    Public Function Load() As IDictionary(Of String, String) Implements ITextureRepositoryProvider.Load
        ' The busy bar comes from the shared locator, so an IBusynessService has to be registered
        ' before Load is called.
        Dim busyness = ServiceLocator.Instance.GetService(Of IBusynessService)
        Dim repository As New TextureRepository(_gameComponent, _resolver, _checkMode)
        Dim errors As New Dictionary(Of String, String)
        ' The packages are copied to an array so that the bar's maximum and the loop count the
        ' same packages.
        Dim packages = _packages.ToArray()

        ' The bar's maximum is the package count; with 3 packages, progress goes 1, 2, 3 and the
        ' bar ends full.
        busyness.SetBusyness("Loading textures...", packages.Length)
        For i = 0 To packages.Length - 1
            Try
                repository.AddPackage(packages(i))
            Catch ex As Exception
                ' A package that throws is recorded under its relative path and the loop goes on
                ' with the next one; a second failure for the same path replaces the first
                ' message.
                errors(packages(i).RelativePathFileName) = ex.Message
            End Try
            ' Progress advances whether the package loaded or failed.
            busyness.SetProgress(i + 1)
        Next

        ' The repository is kept even when some packages failed, and IsLoaded becomes True from
        ' here on.
        _TextureRepository = repository
        ' The dictionary is empty when every package was added.
        Return errors
    End Function

End Class
End Namespace
