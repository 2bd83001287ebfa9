Imports System.IO
Imports System.Linq
Imports UPK.Explorer.Reports
Imports UPK.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.GameProfiles
Imports Xunit

''' <summary>
''' DebugPackages.ScanPackage on packages written by PackageBuilder, and the shell's scan of
''' a folder.
''' </summary>
<Collection("Busyness")>
Public Class ScanPackageTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder under the temp path, because xUnit creates a new class
    ''' instance per test and the GUID in "N" format (32 hex digits, no dashes) keeps the names
    ''' apart.
    ''' </summary>
    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))

    ''' <summary>
    ''' Called after each test; the recursive delete also removes any GameProfile.xml a test wrote
    ''' into the folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _root.Delete(True)
    End Sub

    ''' <summary>
    ''' Scans with the test folder as the root, the textures scan type and the PC platform, the same
    ''' arguments the folder scan below passes to the shell.
    ''' </summary>
    Private Function Scan(file As FileInfo) As PackageScanResult
        Return DebugPackages.ScanPackage(_root, file, ScanPackageType.Textures, Platforms.PC)
    End Function

    <Fact>
    Public Sub ScanPackage_CountsTheTexturesInAKnownFormat()
        Dim file As New FileInfo(Path.Combine(_root.FullName, "Textures.upk"))
        ' One texture is in a known format (DXT1) and one is not (UYVY), so the scan counts 1
        ' supported texture out of 2.
        Call New PackageBuilder().AddTexture("Known", "PF_DXT1").AddTexture("Odd", "PF_UYVY").Write(file)

        Dim result = Scan(file)

        Assert.Equal(ParsingStatus.OK, result.Status)
        Assert.Equal("1/2 supported textures", result.Message)
    End Sub

    <Fact>
    Public Async Function ScanPackagesCommand_ScansEveryPackageUnderTheFolderUntilCancelled() As Task
        ' A.upk is a real package one folder down, while B.upk has the package extension but holds
        ' plain text.
        Call New PackageBuilder().AddTexture("Known", "PF_DXT1").Write(New FileInfo(Path.Combine(_root.CreateSubdirectory("Sub").FullName, "A.upk")))
        System.IO.File.WriteAllText(Path.Combine(_root.FullName, "B.upk"), "This is a text file.")
        Dim busyness = TestBusyness.Register()
        Dim shell As New GameContentViewModel(New DialogDisplayer())

        Dim results = Await shell.ScanPackagesAsync(_root, ScanPackageType.Textures, Platforms.PC)

        ' Relative paths are taken from the scanned root, and the results come back as B.upk, then
        ' Sub/A.upk.
        Assert.Equal({"B.upk", Path.Combine("Sub", "A.upk")}, results.Select(Function(x) x.RelativePath))
        ' The text file gives Ignored rather than a parse error.
        Assert.Equal({ParsingStatus.Ignored, ParsingStatus.OK}, results.Select(Function(x) x.Status))
        ' Progress ends at 2, one step for each of the two .upk files found.
        Assert.Equal(2, busyness.Progress)
        Assert.False(busyness.IsBusy)

        ' With cancellation already set before the call, the scan returns no results at all.
        busyness.IsCancelling = True
        Assert.Empty(Await shell.ScanPackagesAsync(_root, ScanPackageType.Textures, Platforms.PC))
    End Function

    ''' <summary>
    ''' Each case writes the same one-texture package but spoils it in a different way, and the
    ''' status tells which.
    ''' </summary>
    <Theory>
    <InlineData("compressed", ParsingStatus.NotSupported)>
    <InlineData("truncated header", ParsingStatus.PackageHeaderParsingError)>
    <InlineData("excluded", ParsingStatus.Ignored)>
    Public Sub ScanPackage_ReportsWhyAPackageIsNotRead(kind As String, expected As ParsingStatus)
        Dim file As New FileInfo(Path.Combine(_root.FullName, "Startup.upk"))
        Dim builder = New PackageBuilder().AddTexture("Known", "PF_DXT1")
        Select Case kind
            Case "compressed"
                ' A nonzero compression flag makes the scan report NotSupported instead of reading
                ' the package.
                builder.CompressionFlags = 2
                builder.Write(file)
            Case "truncated header"
                ' The file is cut to 40 bytes, so its header cannot be read in full.
                builder.TruncateAt = 40
                builder.Write(file)
            Case "excluded"
                ' The profile in the root excludes "start*.upk", which matches "Startup.upk"
                ' despite the different case, so the file is Ignored.
                System.IO.File.WriteAllText(Path.Combine(_root.FullName, "GameProfile.xml"), "<GameProfile DisplayName=""Test"" Platform=""PC""><ExcludedFile Name=""start*.upk""/></GameProfile>")
                builder.Write(file)
        End Select

        Dim result = Scan(file)

        Assert.Equal(expected, result.Status)
        If kind = "excluded" Then Assert.Equal(UConstants.ExcludedFileMessage, result.Message)
    End Sub

End Class
