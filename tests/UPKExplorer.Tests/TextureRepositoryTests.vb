Imports System.IO
Imports UPK.Explorer.Repositories
Imports Xunit

''' <summary>
''' The texture repository that the shell loads with a game component's packages, as the
''' Extract textures tab lists it: a row per definition, with its reference's package.
''' </summary>
<Collection("Busyness")>
Public Class TextureRepositoryTests
    Implements IDisposable

    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))

    ''' <summary>
    ''' Removes the packages and the game profile written by the test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _root.Delete(True)
    End Sub

    ''' <summary>
    ''' Each expected row is "id:package of its reference", in the tab's order.
    ''' </summary>
    <Theory>
    <InlineData(DuplicateIdCheckMode.None, "Own:B|Shared:A")>
    <InlineData(DuplicateIdCheckMode.MipmapProperties, "Own:B|Shared:A|Shared:C")>
    <InlineData(DuplicateIdCheckMode.ImageDataCheckSum, "Own:B|Shared:A|Shared:B")>
    Public Async Function Load_SplitsATextureIdIntoDefinitionsByTheDuplicateIdCheck(mode As DuplicateIdCheckMode, expected As String) As Task
        ' The profile names a DLC folder, so D.upk belongs to a DLC component, and InDLC never
        ' shows up in component 0.
        File.WriteAllText(Path.Combine(_root.FullName, "GameProfile.xml"), "<GameProfile><DLC Folder=""DLC""/></GameProfile>")
        Call New PackageBuilder().AddTexture("Shared", "PF_DXT1").Write(New FileInfo(Path.Combine(_root.FullName, "A.upk")))
        ' B's copy of Shared has the same format as A's but different image bytes (7s). C's copy
        ' has a different format (DXT5).
        Call New PackageBuilder().AddTexture("Shared", "PF_DXT1", 7).AddTexture("Own", "PF_G8").Write(New FileInfo(Path.Combine(_root.FullName, "B.upk")))
        Call New PackageBuilder().AddTexture("Shared", "PF_DXT5").Write(New FileInfo(Path.Combine(_root.FullName, "C.upk")))
        Call New PackageBuilder().AddTexture("InDLC", "PF_DXT1").Write(New FileInfo(Path.Combine(_root.CreateSubdirectory("DLC").FullName, "D.upk")))

        ' With None, each id gets one row. MipmapProperties splits off C's DXT5 copy.
        ' ImageDataCheckSum splits off B's differing bytes, while C gets no row of its own.
        Using content = Await TestShell.OpenComponentAsync(_root, 0, mode)
            Dim rows = TestShell.Tab(Of TextureCollections.MainViewModel)(content, "Extract textures").Items

            Assert.Equal(expected, String.Join("|", rows.Select(Function(x) $"{x.Id}:{x.Definition.Reference.Package.PackageNameWithoutExtension}")))
        End Using
    End Function

End Class
