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
''' Create texture pack and Inject textures on a game component opened as the shell opens it, with a
''' package holding an 8x8 DXT1 and an 8x8 DXT5. The tab's refresh, export and injection show errors in
''' a MessageBox and cannot run here: the tests match the workspace's DDS files to texture ids, and make
''' the tab's row and detail of a DDS file and what the stand-in finds of it against a texture.
''' </summary>
<Collection("Busyness")>
Public Class TexturePackTests
    Implements IAsyncLifetime

    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))
    Private _content As ContentViewModel
    Private _textures As TextureCollections.MainViewModel

    Public Async Function InitializeAsync() As Task Implements IAsyncLifetime.InitializeAsync
        Call New PackageBuilder().AddTexture("Plain", "PF_DXT1").AddTexture("Alpha", "PF_DXT5").Write(New FileInfo(Path.Combine(_root.FullName, "P.upk")))
        _content = Await TestShell.OpenComponentAsync(_root, 0, DuplicateIdCheckMode.None)
        _textures = TestShell.Tab(Of TextureCollections.MainViewModel)(_content, "Extract textures")
    End Function

    Public Function DisposeAsync() As Task Implements IAsyncLifetime.DisposeAsync
        _content.Dispose()
        _root.Delete(True)
        Dim workspace As New DirectoryInfo(Path.Combine(Utils.Workspace.Folder.FullName, _root.Name))
        If workspace.Exists Then workspace.Delete(True)
        Return Task.CompletedTask
    End Function

    Private ReadOnly Property Component As IGameComponent
        Get
            Return _textures.Items.First().GameComponent
        End Get
    End Property

    ''' <summary>The texture ids that Workspace.GetImportTextures looks for (the shell's repository is the content dialog's own).</summary>
    Private Class Ids
        Implements ITextureRepository

        Public Sub New(ParamArray ids As String())
            IdentifiedTextures = ids.Select(Function(x) New IdentifiedTexture(x)).ToArray()
        End Sub

        Public ReadOnly Property IdentifiedTextures As IEnumerable(Of IdentifiedTexture) Implements ITextureRepository.IdentifiedTextures
    End Class

    ''' <summary>Writes a one-mip DDS file into the component's import folder.</summary>
    Private Function WriteDDS(name As String, format As UPixelFormat, sizeX As UInteger, sizeY As UInteger) As FileInfo
        Dim target As New FileInfo(Path.Combine(Workspace.Folder.FullName, _root.Name, "Import", "Textures", name))
        target.Directory.Create()
        Dim data = New Byte(CInt(PixelFormatInfo.Create(format).GetDataSize(sizeX, sizeY)) - 1) {}
        File.WriteAllBytes(target.FullName, DXT.CreateDDS(sizeX, sizeY, format, TextureEncodingProfile.CreateDefaultPC(), data))
        Return target
    End Function

    <Fact>
    Public Sub GetImportTextures_GivesTheDDSFilesNamedAsATextureId()
        WriteDDS(Path.Combine("DXT1", "plain.dds"), UPixelFormat.DXT1, 8, 8)
        WriteDDS("Other.dds", UPixelFormat.DXT1, 8, 8)
        Workspace.Clear()
        Dim files = Workspace.GetImportTextures(Component, New Ids("Plain", "Alpha"))
        Assert.Equal({"Plain"}, files.Keys)
        Assert.Equal("plain.dds", files("plain").Name)

        WriteDDS("Alpha.dds", UPixelFormat.DXT5, 8, 8)
        Workspace.Clear()
        Assert.Equal({"Alpha", "Plain"}, Workspace.GetImportTextures(Component, New Ids("Plain", "Alpha")).Keys.OrderBy(Function(x) x))
    End Sub

    <Theory>
    <InlineData(UPixelFormat.DXT1, 16, False)>
    <InlineData(UPixelFormat.DXT5, 8, True)>
    Public Sub RowAndDetail_ShowWhetherTheDDSFileCanReplaceTheTexture(format As UPixelFormat, size As Integer, hasError As Boolean)
        Dim dds = DDSFile.StubFromFile(WriteDDS("Plain.dds", format, CUInt(size), CUInt(size)), True)
        Dim texture = _textures.Items.Single(Function(x) x.Id = "Plain").Definition.Reference

        Dim row As New DDSSummaryViewModel("Plain", New TextureImportInfo With {.DDSTextureInfo = dds, .ImportErrorMessage = dds.GetImportErrorMessage(texture.Texture.GetTextureInfo(), False)})
        Dim detail As New DDSViewModel(row.Key, row.TextureInfo)

        Assert.Equal(hasError, row.HasError)
        Assert.Equal({size}, detail.Items.Select(Function(x) CInt(x.SizeX)))
    End Sub

End Class
