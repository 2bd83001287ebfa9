Imports System.IO
Imports System.Linq
Imports UPK.Explorer.PackageLoadOrder
Imports Xunit

''' <summary>
''' A load order row. MainViewModel works the order out in a method that reports errors in
''' a MessageBox, which cannot run here; what is left of the program's own is the row
''' (PackageViewModel) of a package, here one opened as the shell opens it and taken from the
''' Extract textures tab.
''' </summary>
<Collection("Busyness")>
Public Class LoadOrderTests
    Implements IDisposable

    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))

    Public Sub Dispose() Implements IDisposable.Dispose
        _root.Delete(True)
    End Sub

    <Fact>
    Public Async Function PackageViewModel_ShowsTheNameParentsAndTFCsOfAPackage() As Task
        Dim file As New FileInfo(Path.Combine(_root.FullName, "Child.upk"))
        Call New PackageBuilder().AddImport("Parent").AddTexture("Own", "PF_DXT1").AddTexture("Sky", "PF_DXT5", tfcName:="Skies").Write(file)

        Using content = Await TestShell.OpenPackageAsync(file)
            Dim textures = TestShell.Tab(Of TextureCollections.MainViewModel)(content, "Extract textures")
            Dim row As New PackageViewModel(0, New PackageInfo With {.PK = textures.Items.Single().Definition.Reference.Package})

            Assert.Equal({"Child", "Core, Parent", "Skies"}, {row.Name, row.ParentNames, row.TFCNames})
        End Using
    End Function

End Class
