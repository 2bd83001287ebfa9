Imports System.IO
Imports UPK.Explorer.Dialogs
Imports UPK.Explorer.Repositories
Imports Xunit

Public Class DialogTests

    <Fact>
    Public Sub ScanTypeDialogMapsEachOfferedEntryToItsScanType()
        Dim dialog As New SelectScanTypeViewModel()
        ' Selecting each offered entry in turn and reading GetValue gives the values in offering
        ' order, so the assertion fixes both the mapping and the order of the entries.
        Dim values = dialog.ScanTypes.Select(
            Function(x)
                dialog.SelectedScanType = x
                Return dialog.GetValue()
            End Function).ToArray()

        ' Five entries are offered, one per scan type.
        Assert.Equal({ScanPackageType.Textures, ScanPackageType.Materials, ScanPackageType.MaterialInstanceConstants,
                      ScanPackageType.StaticMeshes, ScanPackageType.SkeletalMeshes}, values)
    End Sub

    <Fact>
    Public Sub DuplicateIdCheckDialogMapsEachOfferedEntryToItsMode()
        Dim dialog As New SelectDuplicateIdCheckViewModel()
        Dim values = dialog.IdChecks.Select(
            Function(x)
                dialog.SelectedIdCheck = x
                Return dialog.GetValue()
            End Function).ToArray()

        Assert.Equal({DuplicateIdCheckMode.None, DuplicateIdCheckMode.MipmapProperties, DuplicateIdCheckMode.ImageDataCheckSum}, values)
    End Sub

    <Fact>
    Public Sub GameDialogListsKnownGamesByNameBeforeUnknownOnes()
        ' A temporary folder of game folders, removed in the Finally block even when an assertion
        ' fails.
        Dim root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-games-" & Guid.NewGuid().ToString("N")))
        Try
            ' The indexed overload of Select names the folders Game0, Game1 and Game2; the third
            ' gets no profile, so its game is unknown.
            Dim games = New String() {"B game", "A game", Nothing}.Select(
                Function(name As String, i As Integer)
                    Dim folder = root.CreateSubdirectory("Game" & i)
                    If name IsNot Nothing Then File.WriteAllText(Path.Combine(folder.FullName, "GameProfile.xml"), $"<GameProfile DisplayName=""{name}"" />")
                    ' Each folder is expected to yield exactly one game, whose first component
                    ' goes to the dialog.
                    Return UPK.Utils.GameProfiles.GetGames(Nothing, folder, True, False).Single()
                End Function).ToArray()

            Dim dialog As New SelectGameComponentViewModel(games.Select(Function(x) x.Components.First()), True)

            ' Known games come first, sorted by display name, then the unknown one, shown by its
            ' folder name.
            Assert.Equal({"A game", "B game", "Game2"}, dialog.Components.Select(Function(x) x.DisplayName))
            ' The first listed component is preselected, so Open can run at once; with no
            ' components it cannot.
            Assert.Same(dialog.Components.First(), dialog.SelectedComponent)
            Assert.True(dialog.OpenCommand.CanExecute(Nothing))
            Assert.False(New SelectGameComponentViewModel({}, True).OpenCommand.CanExecute(Nothing))
        Finally
            root.Delete(True)
        End Try
    End Sub

End Class
