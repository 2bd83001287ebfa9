Imports System.IO
Imports System.Text
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.TextureCollections
Imports UPK.Explorer.Utils
Imports Xunit

''' <summary>
''' The Extract textures tab of a game component opened as the shell opens it, with a
''' package holding a DXT1, a DXT5 and a texture whose TFC is missing.
''' </summary>
<Collection("Busyness")>
Public Class TextureCollectionTests
    Implements IAsyncLifetime

    ''' <summary>
    ''' A per-test folder; its GUID name also keeps each test's export folder under the workspace
    ''' apart.
    ''' </summary>
    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))
    Private _content As ContentViewModel
    Private _tab As MainViewModel

    Public Async Function InitializeAsync() As Task Implements IAsyncLifetime.InitializeAsync
        ' The third argument fills Plain's mip data with 5s, which the export test reads back.
        ' Cached's data is kept in a TFC named "Missing" that is never written.
        Call New PackageBuilder().AddTexture("Plain", "PF_DXT1", 5).AddTexture("Alpha", "PF_DXT5").AddTexture("Cached", "PF_DXT1", tfcName:="Missing").
            Write(New FileInfo(Path.Combine(_root.FullName, "P.upk")))
        ' Component 0 is the base game; no duplicate id check is made.
        _content = Await TestShell.OpenComponentAsync(_root, 0, DuplicateIdCheckMode.None)
        _tab = TestShell.Tab(Of MainViewModel)(_content, "Extract textures")
    End Function

    Public Function DisposeAsync() As Task Implements IAsyncLifetime.DisposeAsync
        _content.Dispose()
        _root.Delete(True)
        ' Exports go to the workspace folder named after the test folder, so only this test's
        ' exports are deleted.
        Dim exports As New DirectoryInfo(Path.Combine(Workspace.Folder.FullName, _root.Name))
        If exports.Exists Then exports.Delete(True)
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' OfType skips panel items that are not filters, then the filter is looked up by its exact
    ''' name.
    ''' </summary>
    Private Function GetFilter(panel As FilterCollectionViewModel, name As String) As FilterViewModel
        Return panel.Items.OfType(Of FilterViewModel)().Single(Function(x) x.Name = name)
    End Function

    Private Function ListedIds() As String()
        Return _tab.Items.Select(Function(x) x.Id).ToArray()
    End Function

    <Fact>
    Public Sub Items_AreTheTexturesThatTheFiltersAndTheSearchLetPass()
        ' At first the "Missing" storage filter is off, so Cached is hidden and only Alpha and
        ' Plain are listed.
        Dim missing = GetFilter(_tab.StorageFilter, "Missing")
        Dim dxt1 = GetFilter(_tab.PixelFormatFilter, "DXT1")
        Assert.Equal({"Alpha", "Plain"}, ListedIds())
        Assert.Equal(FilterType.Errors, missing.FilterType)
        Assert.True(_tab.Items.Single(Function(x) x.Id = "Plain").IsSupported)

        ' Turning on the errors filter lists Cached, marked as having an error.
        missing.IsChecked = True
        Assert.Equal({"Alpha", "Cached", "Plain"}, ListedIds())
        Assert.True(_tab.Items.Single(Function(x) x.Id = "Cached").HasError)

        ' Plain and Cached are both DXT1, so unchecking DXT1 leaves only Alpha.
        dxt1.IsChecked = False
        Assert.Equal({"Alpha"}, ListedIds())

        dxt1.IsChecked = True
        ' "LA" matches the "la" in Plain regardless of case, and nothing in Alpha or Cached. DXT1
        ' then shows 1 texture passing out of its 2.
        _tab.SearchFilter = "LA"
        Assert.Equal({"Plain"}, ListedIds())
        Assert.Equal({1, 2}, {dxt1.FilteredCount, dxt1.Count})
    End Sub

    <Fact>
    Public Async Function ExportAllCommand_WritesTheFirstUsedMipOfEachExportableTextureAsDDS() As Task
        ' Cached must be listed so the dictionary below holds its expected path.
        GetFilter(_tab.StorageFilter, "Missing").IsChecked = True
        ' The expected path is workspace/<test folder>/Export/Textures/<pixel format>/<id>.dds.
        Dim files = _tab.Items.ToDictionary(Function(x) x.Id, Function(x) New FileInfo(Path.Combine(Workspace.Folder.FullName, _root.Name, "Export", "Textures", x.PixelFormat.ToString(), x.Id & ".dds")))

        Await _tab.ExportAllCommand.ExecuteAsync()

        Dim dds = File.ReadAllBytes(files("Plain").FullName)
        ' After the "DDS " magic, the height sits at byte 12, the width at 16, the FourCC at 84,
        ' and the data at 128 (4 + 124-byte header). For an 8x8 DXT1 image that is 4 blocks × 8
        ' bytes = 32 bytes.
        Assert.Equal("DDS ", Encoding.ASCII.GetString(dds, 0, 4))
        Assert.Equal({8, 8}, {BitConverter.ToInt32(dds, 12), BitConverter.ToInt32(dds, 16)})
        Assert.Equal("DXT1", Encoding.ASCII.GetString(dds, 84, 4))
        Assert.Equal(Enumerable.Repeat(CByte(5), 32), dds.Skip(128))
        Assert.True(files("Alpha").Exists)
        ' Cached's TFC is missing, so no file is written for it.
        Assert.False(files("Cached").Exists)
        ' After the export, no row can be exported any more.
        Assert.Equal({False, False, False}, _tab.Items.Select(Function(x) x.CanExport))
    End Function

End Class
