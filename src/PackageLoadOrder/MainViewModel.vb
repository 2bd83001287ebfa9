' Computes a package load order on a background task and exposes it as table rows. The constructor
' checks and stores its inputs, then starts Initialize through Task.Run. Initialize walks each
' package depth-first. It recurses first into the parent packages named by the package, then into
' the packages that hold the data of its proxy textures. A package is added to a dictionary only
' after those dependencies, so the dictionary's insertion order is the load order. OnDispose
' clears the shared fields, and Initialize checks _packages at its end to handle a disposal made
' while it was still running. Progress is reported through the busyness service.
Imports System.Windows
Imports UPK.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.ExternalStorages.Packages

Namespace PackageLoadOrder
''' <summary>
''' Pairs a package with the names of the packages that its proxy textures take data from;
''' LoadPackage fills this list.
''' </summary>
Public Class PackageInfo
    Public Property PK As IPackageAdapter
    Public Property SourcePKs As List(Of String) = New List(Of String)
End Class

Public Class MainViewModel : Inherits ViewModelBase

    Private _packages As IEnumerable(Of IPackageAdapter)
    Private _externalStorageResolver As IExternalStorageResolver

    Private _Items As IEnumerable(Of PackageViewModel)
    Public Property Items As IEnumerable(Of PackageViewModel)
        Get
            Return _Items
        End Get
        Set(value As IEnumerable(Of PackageViewModel))
            _Items = value
        End Set
    End Property

    Public Sub New(packages As IEnumerable(Of IPackageAdapter),
                   externalStorageResolver As IExternalStorageResolver)
        If packages Is Nothing Then Throw New ArgumentNullException(NameOf(packages))
        If externalStorageResolver Is Nothing Then Throw New ArgumentNullException(NameOf(externalStorageResolver))

        _packages = packages
        _externalStorageResolver = externalStorageResolver

        ' Work starts as soon as the object is built and runs off the calling thread; Initialize
        ' catches its own exceptions.
        Task.Run(AddressOf Initialize)
    End Sub

    Public Sub Initialize()
        ' Read once, as Dispose clears the field while this may still run.
        Dim externalStorageResolver = _externalStorageResolver
        Try
            Busyness.SetBusyness("Calculating load order...")
            Dim loadedPackages As New Dictionary(Of String, PackageInfo)
            ' Each package is wrapped only once, and every lookup returns these same instances, so
            ' SourcePKs accumulate on a single object per package.
            Dim packages As PackageInfo() = _packages.Select(Function(x) New PackageInfo With {.PK = x}).ToArray()
            ' Names are marked here when a package is entered, not when it finishes, so a cycle
            ' among parents or sources stops the recursion instead of looping.
            Dim loadingPackageNames As New List(Of String)
            For Each package In packages
                LoadPackage(package, externalStorageResolver, packages, loadedPackages, loadingPackageNames)
            Next
            Dim packageItems As New List(Of PackageViewModel)
            Dim id As Integer = 0
            ' Rows are numbered in the dictionary's enumeration order, which is relied on to
            ' follow insertion order: if A names parent B and both are in the set, visiting A
            ' enters B first, so B gets index 0 and A gets index 1.
            For Each kvp In loadedPackages
                packageItems.Add(New PackageViewModel(id, kvp.Value))
                id += 1
            Next
            ' Disposed meanwhile: the rows are disposed here, as OnDispose no longer can.
            If _packages Is Nothing Then
                packageItems.ForEach(Sub(x) x.Dispose())
                Return
            End If
            Me.Items = packageItems
            ' The Items setter raises no notification, so it is raised explicitly here.
            OnPropertyChanged(NameOf(Items))
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Runs on success, on error and on the early return, so the busy state is always
            ' cleared.
            Busyness.SetIdleness()
        End Try
    End Sub

    ''' <summary>
    ''' If Initialize is still running, _Items is still Nothing here, and the rows it builds are
    ''' disposed by Initialize instead.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        _packages = Nothing
        _externalStorageResolver = Nothing
        If _Items IsNot Nothing Then
            _Items.ToList.ForEach(Sub(x) x.Dispose())
            _Items = Nothing
        End If
        MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Packages are identified by name without extension, so a second package with the same name is
    ''' never visited or added, which also keeps the dictionary Add below from meeting a duplicate
    ''' key.
    ''' </summary>
    Private Sub LoadPackage(package As PackageInfo,
                            externalStorageResolver As IExternalStorageResolver,
                            packages As IEnumerable(Of PackageInfo),
                            loadedPackages As IDictionary(Of String, PackageInfo),
                            loadingPackageNames As List(Of String))
        If Not loadingPackageNames.Contains(package.PK.PackageNameWithoutExtension) Then
            loadingPackageNames.Add(package.PK.PackageNameWithoutExtension)
            For Each parentName In package.PK.ParentPackageNames
                ' Parents are matched by name, and a parent that is not in the set is skipped
                ' without error.
                Dim parentPackage As PackageInfo = packages.FirstOrDefault(Function(x) x.PK.PackageNameWithoutExtension = parentName)
                If parentPackage IsNot Nothing Then
                    LoadPackage(parentPackage, externalStorageResolver, packages, loadedPackages, loadingPackageNames)
                End If
            Next

            Dim proxyTextures As IEnumerable(Of ITexture2DAdapter) = package.PK.ProxyTextures
            For Each proxyTexture In proxyTextures
                ' Only the first mipmap returned in highest-quality order is used, and its on-disk
                ' offset together with the texture's object id lets the resolver locate the source
                ' package.
                Dim proxyTextureMipmap As IMipmapAdapter = proxyTexture.GetMipmaps(MipLoadMode.FromHighestQuality, AccessMode.Default, False).FirstOrDefault
                If proxyTextureMipmap IsNot Nothing Then
                    Dim sourcePK As IExternalPackage = externalStorageResolver.GetTextureSourcePackage(proxyTexture.ObjectId, proxyTextureMipmap.BulkDataOnDisk.Offset)
                    Dim sourcePackage As PackageInfo = Nothing
                    If sourcePK IsNot Nothing Then
                        ' Sources are matched by full file path, unlike parents, and a source
                        ' package outside the set is ignored.
                        sourcePackage = packages.FirstOrDefault(Function(x) x.PK.FileInfo.FullName = sourcePK.FileInfo.FullName)
                    End If
                    ' The membership check lists each source once, even when several proxy
                    ' textures point to it, and the recursion runs before the name is recorded so
                    ' the source lands earlier in the order.
                    If sourcePackage IsNot Nothing AndAlso Not package.SourcePKs.Contains(sourcePackage.PK.PackageNameWithoutExtension) Then
                        LoadPackage(sourcePackage, externalStorageResolver, packages, loadedPackages, loadingPackageNames)
                        package.SourcePKs.Add(sourcePackage.PK.PackageNameWithoutExtension)
                    End If
                End If
            Next

            ' Added only after all its dependencies have been handled; in a cycle, the package
            ' entered first ends up after the others.
            loadedPackages.Add(package.PK.PackageNameWithoutExtension, package)
        End If
    End Sub

    ''' <summary>
    ''' The service is fetched from the locator on every access, not cached.
    ''' </summary>
    Private ReadOnly Property Busyness As UPK.Explorer.Services.IBusynessService
        Get
            Return UPK.Explorer.Services.ServiceLocator.Instance.
                GetService(Of UPK.Explorer.Services.IBusynessService)
        End Get
    End Property

End Class
End Namespace
