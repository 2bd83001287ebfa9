Imports System.IO
Imports System.Linq
Imports UPK.Explorer.Packages
Imports UPK.Explorer.Packages.Dialogs
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Compressions
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages
Imports Xunit

''' <summary>
''' Job 7: a package written by PackageBuilder (imports Core, Texture2D, Thing, Engine; exports A,
''' B of class Thing), edited through the package's view models and its dialog service. The test is
''' the dialog displayer: each dialog shown runs the next queued answer.
''' </summary>
Public Class PackageEditTests
    Implements IDisposable, IDialogDisplayer

    Private ReadOnly _file As New FileInfo(Path.Combine(Path.GetTempPath(), $"upk-edit-{Guid.NewGuid():N}.upk"))
    Private ReadOnly _b As New PackageBuilder()
    Private ReadOnly _answers As New Queue(Of Action(Of DialogViewModelBase))

    Public Sub New()
        _b.AddImport("Engine").AddObject("A", "Thing", _b.Properties()).AddObject("B", "Thing", _b.Properties()).Write(_file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _file.Delete()
    End Sub

    Private Function Open() As IPackageAdapter
        Dim upk = UPKPackage.GetPackage(_file, Nothing)
        upk.ReadHeader(Platforms.PC, CompressionFlag.None)
        Return New PackageAdapter(upk, GameProfiles.ObjectDescriptors, Nothing)
    End Function

    Public Function ShowDialogAsync(dialog As DialogViewModelBase) As Task Implements IDialogDisplayer.ShowDialogAsync
        _answers.Dequeue()(dialog)
        Return Task.CompletedTask
    End Function

    Private Shared Sub Run(command As Windows.Input.ICommand)
        DirectCast(command, AsyncRelayCommand).ExecuteAsync().Wait()
    End Sub

    ''' <summary>The name picker that the command opens picks name.</summary>
    Private Sub PickName(name As String, command As Windows.Input.ICommand)
        _answers.Enqueue(Sub(d)
                             Dim names = DirectCast(d, SelectNameViewModel)
                             names.SelectedItem = names.Items.Single(Function(x) x.Value = name)
                             names.OpenCommand.Execute(Nothing)
                         End Sub)
        Run(command)
    End Sub

    <Fact>
    Public Sub ImportEntryIsAddedWithThePickersThenUndone()
        Dim package = Open()
        Dim vm As New ObjectImportsViewModel(package, New PackageDialogService(package, Me))
        vm.Initialize()
        _answers.Enqueue(Sub(d)
                             Dim dialog = DirectCast(d, CreateObjectImportViewModel)
                             PickName("Core", dialog.EditPackageCommand)
                             PickName("Class", dialog.EditTypeCommand)
                             PickName("B", dialog.EditNameCommand)
                             _answers.Enqueue(Sub(o)
                                                  Dim owner = DirectCast(o, SelectObjectReferenceViewModel)
                                                  owner.IsImport = True
                                                  Dim list = DirectCast(owner.Content, SelectObjectImportViewModel)
                                                  list.SelectedItem = list.Items.Single(Function(x) x.Name = "Engine")
                                                  owner.OpenCommand.Execute(Nothing)
                                              End Sub)
                             Run(dialog.EditOwnerCommand)
                             dialog.OpenCommand.Execute(Nothing)
                         End Sub)

        Run(vm.AddItemCommand)

        Dim row = vm.Items.Last()
        Assert.Equal({"4", "Core", "Class", "B", "Import", "Engine", "Package"}, {row.Index.ToString(), row.PackageName, row.TypeName, row.Name, row.OwnerType, row.OwnerName, row.RootTypeName})
        Assert.Equal({True, True}, {row.IsNew, vm.IsOversized})
        Assert.Equal((1, 28), (vm.IsDirtyCount, vm.SizeDiff))
        Assert.Equal("B", package.ObjectImports(4).Name)

        row.UndoCommand.Execute(Nothing)

        Assert.Equal((4, 4), (vm.Items.Count(), package.ObjectImports.Count))
        Assert.Equal((0, 0), (vm.IsDirtyCount, vm.SizeDiff))
    End Sub

    <Fact>
    Public Sub EditedImportEntryIsSavedAndReadBack()
        Dim package = Open()
        Dim vm As New ObjectImportsViewModel(package, New PackageDialogService(package, Me))
        vm.Initialize()
        Dim row = vm.Items.Single(Function(x) x.Name = "Engine")
        _answers.Enqueue(Sub(d)
                             Dim dialog = DirectCast(d, CreateObjectImportViewModel)
                             PickName("Thing", dialog.EditNameCommand)
                             dialog.OpenCommand.Execute(Nothing)
                         End Sub)

        Run(row.EditCommand)
        vm.Save()
        package.Updater.Write(package.FileInfo, CompressionFlag.None)

        Assert.Equal({"Thing", "Thing"}, {row.Name, Open().ObjectImports(3).Name})
        Assert.False(vm.IsDirty)
    End Sub

End Class
