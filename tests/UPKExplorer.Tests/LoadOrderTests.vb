Imports System.IO
Imports System.Linq
Imports UPK.Explorer.PackageLoadOrder
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports Xunit

''' <summary>
''' Job 11: the load order rows of packages written by PackageBuilder. MainViewModel works the order
''' out on a thread-pool task that reports errors in a MessageBox, which cannot run here; the rows
''' are built as it builds them, with the texture sources from the folder's resolver.
''' </summary>
Public Class LoadOrderTests
    Implements IDisposable

    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))

    Public Sub Dispose() Implements IDisposable.Dispose
        _root.Delete(True)
    End Sub

    Private Function Open(name As String, builder As PackageBuilder) As IPackageAdapter
        Dim file As New FileInfo(Path.Combine(_root.FullName, name))
        builder.Write(file)
        Return PackageBuilder.Open(file)
    End Function

    Private Shared Function FirstMip(texture As ITexture2DAdapter) As IMipmapAdapter
        Return texture.GetMipmaps(MipLoadMode.FromHighestQuality, AccessMode.Default, False).First()
    End Function

    <Fact>
    Public Sub PackageViewModel_ListsTheParentsTextureSourcesAndTFCsOfAPackage()
        Dim parent = Open("Parent.upk", New PackageBuilder().AddTexture("Rock", "PF_DXT1"))
        Dim offset = FirstMip(parent.GetTextures().Single()).BulkDataOnDisk.Offset
        Dim child = Open("Child.upk", New PackageBuilder().AddImport("Parent").
            AddTexture("Rock", "PF_DXT1", separateOffset:=offset).AddTexture("Sky", "PF_DXT5", tfcName:="Skies").AddTexture("Own", "PF_DXT1"))
        Dim resolver As New ExternalStorageResolver(_root)

        Dim info As New PackageInfo With {.PK = child}
        For Each proxy In child.ProxyTextures
            Dim source = resolver.GetTextureSourcePackage(proxy.ObjectId, FirstMip(proxy).BulkDataOnDisk.Offset)
            info.SourcePKs.Add({parent, child}.First(Function(x) x.FileInfo.FullName = source.FileInfo.FullName).PackageNameWithoutExtension)
        Next
        Dim row As New PackageViewModel(1, info)

        Assert.Equal({"Child", "Core, Parent", "Parent", "Skies"}, {row.Name, row.ParentNames, row.SourceNames, row.TFCNames})
    End Sub

End Class
