Imports System.IO
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Services
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages
Imports Xunit

''' <summary>
''' Job 2: the texture repository loaded from a game component's packages.
''' </summary>
<Collection("Busyness")>
Public Class TextureRepositoryTests
    Implements IDisposable

    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))

    Public Sub Dispose() Implements IDisposable.Dispose
        _root.Delete(True)
    End Sub

    ''' <summary>The repository of the component's packages, each opened as the shell opens a package.</summary>
    Friend Shared Function LoadRepository(component As IGameComponent, mode As DuplicateIdCheckMode) As ITextureRepository
        TestBusyness.Register()
        Dim packages = component.GetPackageFiles().Select(
            Function(file)
                Dim package = UPKPackage.GetPackage(file, component.PackageFolder)
                package.ReadHeader(Platforms.PC, CompressionFlag.LZO)
                Return CType(New PackageAdapter(package, GameProfiles.ObjectDescriptors, component.Game), IPackageAdapter)
            End Function).ToArray()
        Dim provider As New TextureRepositoryProvider(packages, component, New ExternalStorageResolver(component), mode)
        Assert.Empty(provider.Load())
        Return provider.TextureRepository
    End Function

    <Theory>
    <InlineData(DuplicateIdCheckMode.None, "A+B+C")>
    <InlineData(DuplicateIdCheckMode.MipmapProperties, "A+B|C")>
    <InlineData(DuplicateIdCheckMode.ImageDataCheckSum, "A+C|B")>
    Public Sub Load_SplitsATextureIdIntoDefinitionsByTheDuplicateIdCheck(mode As DuplicateIdCheckMode, expected As String)
        File.WriteAllText(Path.Combine(_root.FullName, "GameProfile.xml"), "<GameProfile><DLC Folder=""DLC""/></GameProfile>")
        Call New PackageBuilder().AddTexture("Shared", "PF_DXT1").Write(New FileInfo(Path.Combine(_root.FullName, "A.upk")))
        Call New PackageBuilder().AddTexture("Shared", "PF_DXT1", 7).AddTexture("Own", "PF_G8").Write(New FileInfo(Path.Combine(_root.FullName, "B.upk")))
        Call New PackageBuilder().AddTexture("Shared", "PF_DXT5").Write(New FileInfo(Path.Combine(_root.FullName, "C.upk")))
        Call New PackageBuilder().AddTexture("InDLC", "PF_DXT1").Write(New FileInfo(Path.Combine(_root.CreateSubdirectory("DLC").FullName, "D.upk")))
        Dim baseGame = GameProfiles.GetGames(Nothing, _root, False, False).Single().Components(0)

        Dim textures = LoadRepository(baseGame, mode).IdentifiedTextures

        Assert.Equal({"Shared", "Own"}, textures.Select(Function(x) x.Id))
        Assert.Equal(expected, String.Join("|", textures.First().Definitions.Select(
            Function(x) String.Join("+", x.Instances.Select(Function(instance) instance.Package.PackageNameWithoutExtension)))))
    End Sub

End Class
