Imports System.IO
Imports System.Linq
Imports UPK.Explorer.Packages.Objects
Imports UPK.Explorer.Reports
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Utils.GameProfiles
Imports Xunit

''' <summary>
''' The material and material instance constant tabs of the object detail, and their package
''' scans, on a package written by PackageBuilder: the texture Tex (export 1), materials M1 and M2,
''' instances MI1, MI2.
''' </summary>
<Collection("Busyness")>
Public Class MaterialTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh temporary folder per test instance holds the package written by the constructor.
    ''' </summary>
    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))
    Private ReadOnly _file As New FileInfo(Path.Combine(_root.FullName, "Materials.upk"))
    ''' <summary>
    ''' The Development mode set below is shared state, restored in Dispose.
    ''' </summary>
    Private ReadOnly _mode As Mode = Workspace.Mode

    ''' <summary>
    ''' xunit builds a new instance for each test, so every test reads a freshly written package.
    ''' </summary>
    Public Sub New()
        Dim b As New PackageBuilder()
        ' An array of one element whose value 1 refers to export 1, the texture Tex.
        Dim references = BitConverter.GetBytes(1).Concat(BitConverter.GetBytes(1)).ToArray()
        ' One texture parameter struct: name Diffuse, value object 1, again Tex.
        Dim parameter = b.Properties(b.Tag("ParameterName", "NameProperty", b.NameRef("Diffuse")), b.Tag("ParameterValue", "ObjectProperty", BitConverter.GetBytes(1)))
        ' M2 has no properties and MI2 only four extra bytes after its empty property list, so
        ' each scan finds one supported object of two.
        b.AddTexture("Tex", "PF_DXT1").
            AddObject("M1", "Material", b.Properties(b.Tag("Expressions", "ArrayProperty", references), b.Tag("ReferencedTextures", "ArrayProperty", references))).
            AddObject("M2", "Material", b.Properties()).
            AddObject("MI1", "MaterialInstanceConstant", b.Properties(b.Tag("TextureParameterValues", "ArrayProperty", BitConverter.GetBytes(1).Concat(parameter).ToArray()))).
            AddObject("MI2", "MaterialInstanceConstant", b.Properties().Concat({1, 2, 3, 4}).ToArray()).
            Write(_file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Workspace.Mode = _mode
        _root.Delete(True)
    End Sub

    ''' <summary>In Development mode, as the detail shows the extra data only there.</summary>
    <Fact>
    Public Async Function TabsListTheReferencesAndNamesByName() As Task
        Workspace.Mode = Mode.Development
        Using content = Await TestShell.OpenPackageAsync(_file)
            Dim edit = TestShell.Tab(Of PackageCollections.MainViewModel)(content, "Edit package")
            ' Opens the detail of the named object and returns the content of the tab whose header
            ' matches exactly, e.g. "1 Textures" for one texture reference.
            Dim tab = Function(name As String, header As String) TestShell.Detail(edit, name).TabItems.Single(Function(x) x.Header = header).Content

            Assert.Equal({"Tex"}, DirectCast(tab("M1", "1 Expressions"), Materials.ObjectReferencesViewModel).Items)
            Assert.Equal({"Tex"}, DirectCast(tab("M1", "1 Textures"), Materials.TexturesViewModel).Items)
            Assert.Equal({"Tex"}, DirectCast(tab("MI1", "1 Textures"), MaterialInstanceConstants.TexturesViewModel).Items)
            Assert.Equal({"Diffuse"}, DirectCast(tab("MI1", "1 Names"), MaterialInstanceConstants.NamesViewModel).Items)
            ' The trailing bytes 1, 2, 3, 4 read as a little-endian integer give &H4030201.
            Assert.Equal({&H4030201}, DirectCast(tab("MI2", "Unsupported data (4B)"), ExtraDataViewModel).Items.Select(Function(x) x.IntValue))
        End Using
    End Function

    ''' <summary>The scan type is given by name: xunit drops theories whose data are of the program's own types.</summary>
    <Theory>
    <InlineData("Materials", "1/2 supported materials")>
    <InlineData("MaterialInstanceConstants", "1/2 supported material instance constants")>
    Public Sub ScanCountsTheObjectsWithReferencesOrNames(scanType As String, expected As String)
        ' Enum.Parse turns the theory's string back into the ScanPackageType value.
        Dim result = DebugPackages.ScanPackage(_root, _file, [Enum].Parse(Of ScanPackageType)(scanType), Platforms.PC)

        Assert.Equal(ParsingStatus.OK, result.Status)
        ' M1 and MI1 count as supported; M2 and MI2, with no references or names, do not.
        Assert.Equal(expected, result.Message)
    End Sub

End Class
