Imports System.IO
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.TexturePacks
Imports UPK.Explorer.Utils
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.PackageProfiles
Imports Xunit

''' <summary>
''' Jobs 5 and 6: the workspace's DDS files matched to the textures of a package with an 8x8 DXT1
''' and an 8x8 DXT5, and the rows and detail that the texture pack tab makes of them (its refresh
''' itself mentions WPF types).
''' </summary>
<Collection("Busyness")>
Public Class TexturePackTests
    Implements IDisposable

    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))
    Private ReadOnly _component As IGameComponent
    Private ReadOnly _repository As ITextureRepository

    Public Sub New()
        Call New PackageBuilder().AddTexture("Plain", "PF_DXT1").AddTexture("Alpha", "PF_DXT5").Write(New FileInfo(Path.Combine(_root.FullName, "P.upk")))
        _component = GameProfiles.GetGames(Nothing, _root, True, False).Single().Components(0)
        _repository = TextureRepositoryTests.LoadRepository(_component, DuplicateIdCheckMode.None)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _root.Delete(True)
        Dim workspace As New DirectoryInfo(Path.Combine(Utils.Workspace.Folder.FullName, _root.Name))
        If workspace.Exists Then workspace.Delete(True)
    End Sub

    ''' <summary>Writes a one-mip DDS file into the component's import folder.</summary>
    Private Sub WriteDDS(name As String, format As UPixelFormat, sizeX As UInteger, sizeY As UInteger)
        Dim target As New FileInfo(Path.Combine(Workspace.Folder.FullName, _root.Name, "Import", "Textures", name))
        target.Directory.Create()
        Dim data = New Byte(CInt(PixelFormatInfo.Create(format).GetDataSize(sizeX, sizeY)) - 1) {}
        File.WriteAllBytes(target.FullName, DXT.CreateDDS(sizeX, sizeY, format, TextureEncodingProfile.CreateDefaultPC(), data))
    End Sub

    <Fact>
    Public Sub GetImportTextures_GivesTheDDSFilesNamedAsATextureId()
        WriteDDS(Path.Combine("DXT1", "plain.dds"), UPixelFormat.DXT1, 8, 8)
        WriteDDS("Other.dds", UPixelFormat.DXT1, 8, 8)
        Workspace.Clear()
        Dim files = Workspace.GetImportTextures(_component, _repository)
        Assert.Equal({"Plain"}, files.Keys)
        Assert.Equal("plain.dds", files("plain").Name)

        WriteDDS("Alpha.dds", UPixelFormat.DXT5, 8, 8)
        Workspace.Clear()
        Assert.Equal({"Alpha", "Plain"}, Workspace.GetImportTextures(_component, _repository).Keys.OrderBy(Function(x) x))
    End Sub

    <Theory>
    <InlineData("Plain", UPixelFormat.DXT1, 16, 16, Nothing)>
    <InlineData("Plain", UPixelFormat.DXT5, 8, 8, "The DDS file's pixel format (DXT5) is not the texture's (DXT1).")>
    <InlineData("Alpha", UPixelFormat.DXT5, 8, 4, "The DDS file's size (8x4) does not have the aspect ratio of the texture's (8x8).")>
    Public Sub ImportRowAndDetail_ShowWhetherTheDDSFileCanReplaceTheTexture(id As String, format As UPixelFormat, sizeX As Integer, sizeY As Integer, expectedError As String)
        WriteDDS(id & ".dds", format, CUInt(sizeX), CUInt(sizeY))
        Workspace.Clear()
        Dim instance = _repository.IdentifiedTextures.Single(Function(x) x.Id = id).Definitions.Single().Reference

        ' As the tab's refresh does.
        Dim info As New TextureImportInfo With {.DDSFileInfo = Workspace.GetImportTextures(_component, _repository)(id)}
        info.DDSTextureInfo = DDSFile.StubFromFile(info.DDSFileInfo, True)
        info.PackageTextureInfo = instance.Texture.GetTextureInfo()
        info.ImportErrorMessage = info.DDSTextureInfo.GetImportErrorMessage(info.PackageTextureInfo, instance.Package.Profile.Summary.HasBulkDataTable)
        Dim row As New DDSSummaryViewModel(id, info)
        Dim detail As New DDSViewModel(row.Key, row.TextureInfo)

        Assert.Equal(expectedError, row.TextureInfo.ImportErrorMessage)
        Assert.Equal(expectedError IsNot Nothing, row.HasError)
        Assert.Equal({sizeX}, detail.Items.Select(Function(x) CInt(x.SizeX)))
    End Sub

End Class
