Imports System.IO
Imports System.Linq
Imports UPK.Explorer.Reports
Imports UPK.Explorer.Repositories
Imports UPK.Utils.GameProfiles
Imports Xunit

''' <summary>
''' The Meshes tab of packages opened as the shell opens them, and the package scans of meshes, on
''' packages written by PackageBuilder. The 3D preview and the UV maps build WPF geometry, which
''' cannot run here.
''' </summary>
<Collection("Busyness")>
Public Class MeshTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh temporary folder per test instance; every package written by Write goes into it.
    ''' </summary>
    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))

    Public Sub Dispose() Implements IDisposable.Dispose
        _root.Delete(True)
    End Sub

    Private Function Write(name As String, builder As PackageBuilder) As FileInfo
        Dim file As New FileInfo(Path.Combine(_root.FullName, name))
        builder.Write(file)
        Return file
    End Function

    ''' <summary>Waits for the list's reload, which selects its first item at the end.</summary>
    Private Shared Async Function Reloaded(tab As MeshCollections.MainViewModel) As Task
        ' Polls up to 500 times at 10 ms, about five seconds, and returns quietly on timeout, so a
        ' reload that never ends shows up as a failing assertion rather than a hang.
        For i = 1 To 500
            If tab.SelectedItem IsNot Nothing Then Return
            Await Task.Delay(10)
        Next
    End Function

    <Fact>
    Public Async Function MeshCollections_ListsGroupsAndFiltersTheMeshesOfThePackages() As Task
        ' A.upk holds a static Rock and a skeletal Body, B.upk a second static Rock.
        Write("A.upk", New PackageBuilder().AddMesh("Rock", False).AddMesh("Body", True))
        Write("B.upk", New PackageBuilder().AddMesh("Rock", False))
        Using content = Await TestShell.OpenComponentAsync(_root, 0, DuplicateIdCheckMode.None)
            Dim tab = TestShell.Tab(Of MeshCollections.MainViewModel)(content, "Meshes")

            Await Reloaded(tab)
            ' Grouped by object id, the two Rocks show as one item; the list is sorted by name.
            Assert.Equal({"Body", "Rock"}, tab.Items.Select(Function(x) x.Name))
            Assert.Equal({1, 1}, {tab.StaticMeshCount, tab.SkeletalMeshCount})
            tab.SelectedItem = tab.Items.Last()
            ' The last item, Rock, lies in both packages, so its detail lists both names.
            Assert.Equal({"A.upk", "B.upk"}, tab.Detail.PackageNames)
            Assert.True(tab.Detail.ShowPackages)

            ' Ungrouped, each package's Rock is its own item, so the static count rises from 1 to
            ' 2.
            tab.GroupByObjectId = False
            Await Reloaded(tab)
            Assert.Equal({2, 1}, {tab.StaticMeshCount, tab.SkeletalMeshCount})
            Assert.Equal({"Body", "Rock", "Rock"}, tab.Items.Select(Function(x) x.Id))

            ' The filter is expected to match regardless of case: "OD" finds "Body" but neither
            ' "Rock".
            tab.SearchFilter = "OD"
            Assert.Equal({"Body"}, tab.Items.Select(Function(x) x.Id))
            ' With the filter still applied and skeletal meshes hidden, nothing is left.
            tab.ShowSkeletalMeshes = False
            Assert.Empty(tab.Items)
        End Using
    End Function

    <Fact>
    Public Async Function Bones_ShowTheRootBoneAndTheBonesBelowIt() As Task
        Using content = Await TestShell.OpenPackageAsync(Write("Bones.upk", New PackageBuilder().AddMesh("Body", True)))
            Dim tab = TestShell.Tab(Of MeshCollections.MainViewModel)(content, "Meshes")
            Await Reloaded(tab)

            Dim bones = tab.Detail.Bones

            ' The root bone is named apart from the bones below it.
            Assert.Equal("Root", bones.BoneName)
            Assert.Equal({"Spine"}, bones.SkeletonBoneNames)
        End Using
    End Function

    ''' <summary>
    ''' The third argument sets Rock's triangle count; with 3 the static mesh scan stops on Rock
    ''' with its read error, while the skeletal scan counts only Body.
    ''' </summary>
    <Theory>
    <InlineData(ScanPackageType.StaticMeshes, 2, ParsingStatus.OK, "2/2 supported static meshes")>
    <InlineData(ScanPackageType.SkeletalMeshes, 2, ParsingStatus.OK, "1/1 supported skeletal meshes")>
    <InlineData(ScanPackageType.StaticMeshes, 3, ParsingStatus.StaticMeshParsingError, "Rock: a section of 3 triangles from index 0 of 6.")>
    Public Sub ScanPackage_ReadsTheMeshesOfAKind(scanType As ScanPackageType, triangles As Integer, status As ParsingStatus, message As String)
        Dim file = Write("Meshes.upk", New PackageBuilder().AddTexture("Known", "PF_DXT1").
            AddMesh("Rock", False, triangles).AddMesh("Tree", False).AddMesh("Body", True))

        Dim result = DebugPackages.ScanPackage(_root, file, scanType, Platforms.PC)

        ' Comparing status and message together shows both in one failure message.
        Assert.Equal({status.ToString(), message}, {result.Status.ToString(), result.Message})
    End Sub

    <Fact>
    Public Async Function MeshCollections_DamagedMeshDetailOpensWithItsReadError() As Task
        Using content = Await TestShell.OpenPackageAsync(Write("Damaged.upk", New PackageBuilder().AddMesh("Body", True, 3).AddMesh("Rock", False)))
            Dim tab = TestShell.Tab(Of MeshCollections.MainViewModel)(content, "Meshes")
            Await Reloaded(tab)

            ' The damaged skeletal mesh still opens its detail, whose bones and UV maps both carry
            ' the same read error.
            Assert.Equal("Body: a section of 3 triangles from index 0 of 6.", tab.Detail.Bones.ErrorMessage)
            Assert.Equal(tab.Detail.Bones.ErrorMessage, tab.Detail.UVMaps.ErrorMessage)
            Assert.True(tab.SelectedItem.HasError)

            ' Moving on disposes the damaged mesh's detail, whose UV maps hold no materials.
            tab.SelectedItem = tab.Items.Last()
            ' Selecting the last item, Rock, replaces the damaged detail with Rock's.
            Assert.Equal("Rock", tab.Detail.Name)
        End Using
    End Function

End Class
