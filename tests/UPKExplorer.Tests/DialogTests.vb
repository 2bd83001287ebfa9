Imports UPK.Explorer.Dialogs
Imports UPK.Explorer.Repositories
Imports Xunit

Public Class DialogTests

    <Fact>
    Public Sub ScanTypeDialogMapsEachOfferedEntryToItsScanType()
        Dim dialog As New SelectScanTypeViewModel()
        Dim values = dialog.ScanTypes.Select(
            Function(x)
                dialog.SelectedScanType = x
                Return dialog.GetValue()
            End Function).ToArray()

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

        Assert.Equal({DuplicateIdCheckMode.None, DuplicateIdCheckMode.ImageDataCheckSum}, values)
    End Sub

End Class
