Imports System.IO
Imports System.Threading.Tasks
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Utils
Imports UPK.Presentation.Dialogs
Imports UPK.Utils
Imports Xunit

''' <summary>
''' The shell opens a game component or one package into the content dialog.
''' </summary>
<Collection("Busyness")>
Public Class ContentViewModelTests
    Implements IDisposable, IDialogDisplayer

    ''' <summary>
    ''' Each test instance gets its own temporary folder with a GUID in its name, so packages
    ''' written by one test never meet another's; Dispose removes it with everything in it.
    ''' </summary>
    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-tests-" & Guid.NewGuid().ToString("N")))
    ''' <summary>
    ''' Workspace.Mode is shared state that the theories change, so the value found at construction
    ''' is kept here and put back in Dispose; the Busyness collection keeps these tests from running
    ''' in parallel with the other classes in it.
    ''' </summary>
    Private ReadOnly _mode As Mode = Workspace.Mode
    ''' <summary>
    ''' Every dialog the shell asks to show lands here, so a test can assert that nothing was
    ''' reported or inspect the one report.
    ''' </summary>
    Private ReadOnly _shown As New List(Of DialogViewModelBase)

    Public Sub Dispose() Implements IDisposable.Dispose
        Workspace.Mode = _mode
        _root.Delete(True)
    End Sub

    ''' <summary>
    ''' The test class itself is the dialog displayer handed to the shell: it records the dialog and
    ''' completes at once, so opening never waits on a user.
    ''' </summary>
    Public Function ShowDialogAsync(dialog As DialogViewModelBase) As Task Implements IDialogDisplayer.ShowDialogAsync
        _shown.Add(dialog)
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Joining the headers with "|" lets one string check both the tabs and their order, e.g.
    ''' "Extract textures|Inject textures|Meshes|Load order".
    ''' </summary>
    Private Shared Function Headers(content As ContentViewModel) As String
        Return String.Join("|", content.TabItems.Select(Function(x) x.Header))
    End Function

    <Theory>
    <InlineData(Mode.Standard, "Extract textures|Inject textures|Meshes|Load order")>
    <InlineData(Mode.Managing, "Extract textures|Inject textures|Edit package|Meshes|Load order")>
    Public Async Function OpenSinglePackage_TitleIsTheFullPath(mode As Mode, expected As String) As Task
        Workspace.Mode = mode
        Dim file As New FileInfo(Path.Combine(_root.FullName, "A.upk"))
        ' Call lets a method be invoked on a New expression as a statement.
        Call New PackageBuilder().AddTexture("Rock", "PF_DXT1").Write(file)

        Using content = Await TestShell.OpenPackageAsync(file, Me)
            Assert.Equal(file.FullName, content.Title)
            Assert.Equal(expected, Headers(content))
            ' The cast also checks that the tab selected after opening is the texture list.
            Dim textures = DirectCast(content.SelectedTabItem.Content, TextureCollections.MainViewModel)
            Assert.Equal({"Rock"}, textures.Items.Select(Function(x) x.Id))
        End Using
    End Function

    ''' <summary>
    ''' Component 0 is the game itself and 1 its DLC; the DLC title is the game's display name, a
    ''' colon and the DLC's display name.
    ''' </summary>
    <Theory>
    <InlineData(0, Mode.Standard, "Some Game", "Extract textures|Create texture pack|Meshes|Load order")>
    <InlineData(1, Mode.Managing, "Some Game: First pack", "Extract textures|Create texture pack|Edit packages|Meshes|Load order")>
    Public Async Function OpenGameComponent_TitleNamesTheGameAndTheDLC(component As Integer, mode As Mode, title As String, expected As String) As Task
        Workspace.Mode = mode
        ' The profile declares one DLC in the folder DLC, so A.upk belongs to component 0 and
        ' B.upk, written into that folder, to component 1.
        File.WriteAllText(Path.Combine(_root.FullName, "GameProfile.xml"), "<GameProfile DisplayName=""Some Game""><DLC Folder=""DLC"" DisplayName=""First pack""/></GameProfile>")
        Call New PackageBuilder().AddTexture("Rock", "PF_DXT1").Write(New FileInfo(Path.Combine(_root.FullName, "A.upk")))
        Call New PackageBuilder().AddTexture("Sky", "PF_DXT5").Write(New FileInfo(Path.Combine(_root.CreateSubdirectory("DLC").FullName, "B.upk")))

        Using content = Await TestShell.OpenComponentAsync(_root, component, DuplicateIdCheckMode.None, Me)
            Assert.Equal(title, content.Title)
            Assert.Equal(expected, Headers(content))
            ' Single shows that each component lists only its own package's texture.
            Assert.Single(DirectCast(content.SelectedTabItem.Content, TextureCollections.MainViewModel).Items)
        End Using
        Assert.Empty(_shown)
    End Function

    <Fact>
    Public Async Function OpenGameComponent_ReportsAndLeavesOutAPackageItCannotRead() As Task
        Call New PackageBuilder().AddTexture("Rock", "PF_DXT1").Write(New FileInfo(Path.Combine(_root.FullName, "A.upk")))
        ' B.upk is written with CompressionFlags 2 and no objects; the test expects it to be
        ' reported and left out while A.upk still opens.
        Call New PackageBuilder() With {.CompressionFlags = 2}.Write(New FileInfo(Path.Combine(_root.FullName, "B.upk")))

        Using content = Await TestShell.OpenComponentAsync(_root, 0, DuplicateIdCheckMode.None, Me)
            ' Without a GameProfile.xml the title is the folder name followed by "(Unknown game)".
            Assert.Equal($"{_root.Name} (Unknown game)", content.Title)
            Assert.Single(DirectCast(content.SelectedTabItem.Content, TextureCollections.MainViewModel).Items)
        End Using
        ' Exactly one dialog is shown, the errors report, keyed by the full path of the package
        ' that failed.
        Dim report = DirectCast(Assert.Single(_shown), ErrorsViewModel)
        Assert.Equal({Path.Combine(_root.FullName, "B.upk")}, report.Errors.Select(Function(x) x.Key))
    End Function

    <Fact>
    Public Async Function OpenGameComponent_ProxyTextureLiesInAnotherPackage() As Task
        ' A texture written with separateOffset 0 is expected to show the external-package storage
        ' name in place of a TFC name, without any error being reported.
        Call New PackageBuilder().AddTexture("Proxy", "PF_DXT1", separateOffset:=0).Write(New FileInfo(Path.Combine(_root.FullName, "A.upk")))

        Using content = Await TestShell.OpenComponentAsync(_root, 0, DuplicateIdCheckMode.None, Me)
            Dim texture = Assert.Single(DirectCast(content.SelectedTabItem.Content, TextureCollections.MainViewModel).Items)
            Assert.Equal(UConstants.LocalStorageAsExternalPackageName, texture.TFC)
        End Using
        Assert.Empty(_shown)
    End Function

End Class
