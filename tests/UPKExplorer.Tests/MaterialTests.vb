Imports System.IO
Imports System.Linq
Imports UPK.Explorer.Packages.Objects
Imports UPK.Explorer.Reports
Imports UPK.Utils
Imports UPK.Utils.Compressions
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages
Imports Xunit

''' <summary>
''' The material and material instance constant tabs, and their scans (job 12), on a package
''' written by PackageBuilder: the texture Tex (export 1), materials M1 and M2, instances MI1, MI2.
''' </summary>
Public Class MaterialTests
    Implements IDisposable

    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))
    Private ReadOnly _file As New FileInfo(Path.Combine(_root.FullName, "Materials.upk"))

    Public Sub New()
        Dim b As New PackageBuilder()
        Dim references = BitConverter.GetBytes(1).Concat(BitConverter.GetBytes(1)).ToArray()
        Dim parameter = b.Properties(b.Tag("ParameterName", "NameProperty", b.NameRef("Diffuse")), b.Tag("ParameterValue", "ObjectProperty", BitConverter.GetBytes(1)))
        b.AddTexture("Tex", "PF_DXT1").
            AddObject("M1", "Material", b.Properties(b.Tag("Expressions", "ArrayProperty", references), b.Tag("ReferencedTextures", "ArrayProperty", references))).
            AddObject("M2", "Material", b.Properties()).
            AddObject("MI1", "MaterialInstanceConstant", b.Properties(b.Tag("TextureParameterValues", "ArrayProperty", BitConverter.GetBytes(1).Concat(parameter).ToArray()))).
            AddObject("MI2", "MaterialInstanceConstant", b.Properties().Concat({1, 2, 3, 4}).ToArray()).
            Write(_file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _root.Delete(True)
    End Sub

    <Fact>
    Public Sub TabsListTheReferencesAndNamesByName()
        Dim upk = UPKPackage.GetPackage(_file, Nothing)
        upk.ReadHeader(Platforms.PC, CompressionFlag.None)
        Dim package As New UPK.Utils.Adapters.PackageAdapter(upk, GameProfiles.ObjectDescriptors, Nothing)
        Dim material = package.GetMaterials().First()
        Dim instances = package.GetMaterialInstanceConstants().ToArray()

        Assert.Equal({"Tex"}, New Materials.ObjectReferencesViewModel(material).Items)
        Assert.Equal({"Tex"}, New Materials.TexturesViewModel(material).Items)
        Assert.Equal({"Tex"}, New MaterialInstanceConstants.TexturesViewModel(instances(0)).Items)
        Assert.Equal({"Diffuse"}, New MaterialInstanceConstants.NamesViewModel(instances(0)).Items)
        Assert.Equal({&H4030201}, New ExtraDataViewModel(instances(1)).Items.Select(Function(x) x.IntValue))
    End Sub

    ''' <summary>The scan type is given by name: xunit drops theories whose data are of the program's own types.</summary>
    <Theory>
    <InlineData("Materials", "1/2 supported materials")>
    <InlineData("MaterialInstanceConstants", "1/2 supported material instance constants")>
    Public Sub ScanCountsTheObjectsWithReferencesOrNames(scanType As String, expected As String)
        Dim result = DebugPackages.ScanPackage(_root, _file, [Enum].Parse(Of ScanPackageType)(scanType), Platforms.PC)

        Assert.Equal(ParsingStatus.OK, result.Status)
        Assert.Equal(expected, result.Message)
    End Sub

End Class
