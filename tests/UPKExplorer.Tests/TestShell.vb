Imports System.IO
Imports System.Threading.Tasks
Imports UPK.Explorer.Repositories
Imports UPK.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.GameProfiles

''' <summary>
''' Opens test packages as the shell's Open package and Open game folder commands do once their
''' dialogs are answered (the game of the folder, platform PC), and gives a tab's content of the
''' content dialog they return. It registers TestBusyness, so its users are in the collection
''' "Busyness". Dialogs that the program shows go to dialogDisplayer, else to the modal displayer.
''' </summary>
Friend Module TestShell

    Public Function OpenPackageAsync(file As FileInfo, Optional dialogDisplayer As IDialogDisplayer = Nothing) As Task(Of ContentViewModel)
        TestBusyness.Register()
        Dim game = GameProfiles.GetGames(file, file.Directory, True, False).First()
        Return New GameContentViewModel(If(dialogDisplayer, New DialogDisplayer())).OpenSinglePackageAsync(file, game, Platforms.PC)
    End Function

    ''' <param name="component">0 for the base game, then its DLC.</param>
    Public Function OpenComponentAsync(folder As DirectoryInfo, component As Integer, checkMode As DuplicateIdCheckMode, Optional dialogDisplayer As IDialogDisplayer = Nothing) As Task(Of ContentViewModel)
        TestBusyness.Register()
        Dim game = GameProfiles.GetGames(Nothing, folder, True, False).Single()
        Return New GameContentViewModel(If(dialogDisplayer, New DialogDisplayer())).OpenGameComponentAsync(game.Components(component), checkMode)
    End Function

    ''' <summary>The content of the tab whose header starts so.</summary>
    Public Function Tab(Of T)(content As ContentViewModel, header As String) As T
        Return DirectCast(CObj(content.TabItems.Single(Function(x) x.Header.StartsWith(header)).Content), T)
    End Function

    ''' <summary>Selects the object in the Edit package tab's tree; its detail.</summary>
    Public Function Detail(tab As PackageCollections.MainViewModel, name As String) As Packages.Objects.MainViewModel
        Dim objects = tab.SelectedPackage.Objects
        objects.SelectedItem = objects.Items.Single(Function(x) x.Name = name)
        Return objects.Detail
    End Function

End Module
