Imports System.IO
Imports System.Linq
Imports UPK.Explorer.Packages
Imports UPK.Explorer.Packages.Dialogs
Imports UPK.Explorer.Packages.Objects
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports Xunit
Imports EditTab = UPK.Explorer.PackageCollections.MainViewModel

''' <summary>
''' Jobs 7 and 8: a package written by PackageBuilder (imports Core, Texture2D, Thing, Engine;
''' exports A and B of class Thing, each with an IntProperty N), edited through the Edit package tab
''' and its dialogs, saved and read back. The test is the dialog displayer: each dialog shown runs
''' the next queued answer.
''' </summary>
<Collection("Busyness")>
Public Class PackageEditTests
    Implements IDisposable, IDialogDisplayer

    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-edit-" & Guid.NewGuid().ToString("N")))
    Private ReadOnly _file As New FileInfo(Path.Combine(_root.FullName, "Edit.upk"))
    Private ReadOnly _b As New PackageBuilder()
    Private ReadOnly _answers As New Queue(Of Action(Of DialogViewModelBase))
    Private ReadOnly _mode As Mode = Workspace.Mode

    Public Sub New()
        TestBusyness.Register()
        _b.AddImport("Engine").AddObject("A", "Thing", N(3)).AddObject("B", "Thing", N(5)).Write(_file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Workspace.Mode = _mode
        _root.Delete(True)
    End Sub

    Private Function N(value As Integer) As Byte()
        Return _b.Properties(_b.Tag("N", "IntProperty", BitConverter.GetBytes(value)))
    End Function

    Private Function OpenTab() As EditTab
        Dim component = GameProfiles.GetGames(Nothing, _root, True, False).Single().Components.First()
        Return New EditTab({PackageBuilder.Open(_file)}, component, New ExternalStorageResolver(_root), True, Me)
    End Function

    ''' <summary>The Edit package tab of the package, opened as the shell opens it in Managing mode.</summary>
    Private Async Function OpenThroughShell() As Task(Of EditTab)
        Workspace.Mode = Mode.Managing
        Dim content = Await New GameContentViewModel(Me).OpenSinglePackageAsync(_file, GameProfiles.GetGames(_file, _root, True, False).Single(), Platforms.PC)
        Return DirectCast(content.TabItems.Single(Function(x) x.Header = "Edit package").Content, EditTab)
    End Function

    Private Shared Function Value(package As IPackageAdapter, name As String) As Integer
        Dim item = package.GetObject(package.ObjectExports.Single(Function(x) x.ObjectName.ToString() = name))
        Return item.Properties.Values.OfType(Of FObjectIntPropertyAdapter)().Single().Value
    End Function

    ''' <summary>Selects the object in the tree and sets its N in the properties tab.</summary>
    Private Shared Function Edit(tab As EditTab, name As String, value As Integer) As Objects.MainViewModel
        Dim objects = tab.SelectedPackage.Objects
        objects.SelectedItem = objects.Items.Single(Function(x) x.Name = name)
        Dim properties = DirectCast(objects.Detail.Content, Objects.Properties.MainViewModel)
        Dim row = properties.Properties.Cast(Of NamedEditableValueViewModel)().Single()
        DirectCast(DirectCast(row.Content, Objects.Properties.EditablePropertyViewModel).Content, Objects.ValueEditors.SimpleTypes.IntViewModel).IntValue = value
        Return objects.Detail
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
        Dim package = PackageBuilder.Open(_file)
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
        Dim tab = OpenTab()
        Dim row = tab.SelectedPackage.Imports.Items.Single(Function(x) x.Name = "Engine")
        _answers.Enqueue(Sub(d)
                             Dim dialog = DirectCast(d, CreateObjectImportViewModel)
                             PickName("Thing", dialog.EditNameCommand)
                             dialog.OpenCommand.Execute(Nothing)
                         End Sub)

        Run(row.EditCommand)
        tab.Save()

        Assert.Equal("Thing", PackageBuilder.Open(_file).ObjectImports(3).Name)
        Assert.False(tab.SelectedPackage.IsDirty)
    End Sub

    <Fact>
    Public Sub EditedRenamedAndDeletedObjectsAreSavedAndReadBack()
        Dim tab = OpenTab()
        Dim b = Edit(tab, "B", 42)
        PickName("Engine", b.EditNameCommand)
        Dim a = Edit(tab, "A", 3)
        a.DeleteCommand.Execute(Nothing)
        Assert.Equal(2, tab.SelectedPackage.Objects.IsDirtyCount)

        tab.Save()

        Dim package = PackageBuilder.Open(_file)
        Assert.Equal({"A", "Engine"}, package.ObjectExports.Select(Function(x) x.ObjectName.ToString()))
        Assert.Equal((0, 42), (package.ObjectExports(0).SerializedData.Size, Value(package, "Engine")))
        Assert.Equal(0, tab.SelectedPackage.Objects.IsDirtyCount)
    End Sub

    <Fact>
    Public Sub ObjectTreeGroupsByOuterAndFilters()
        _b.AddObject("Group", "Package", _b.Properties()).AddObject("Inner", "Thing", N(1), "Group").Write(_file)
        Dim objects = OpenTab().SelectedPackage.Objects

        Assert.Equal({"A", "B", "Group"}, objects.RootItems.Select(Function(x) x.Name))
        Assert.Equal({"A", "B", "Group"}, objects.Items.Select(Function(x) x.Name))
        objects.RootItems.Last().IsExpanded = True
        Assert.Equal({"A", "B", "Group", "Inner"}, objects.Items.Select(Function(x) x.Name))
        Assert.Equal(1, objects.Items.Last().Level)

        objects.RootItems.Last().IsExpanded = False
        objects.TypeSearchFilter = "thing"
        objects.SearchFilter = "group."
        Assert.Equal({"Inner"}, objects.Items.Select(Function(x) x.Name))
        objects.SearchFilter = Nothing
        objects.TypeSearchFilter = "Pack"
        objects.ExactTypeMatch = True
        Assert.Empty(objects.Items)
    End Sub

    <Fact>
    Public Async Function ObjectImportedAsCopyFromAnotherPackageHasItsNamesAndReferencesRemapped() As Task
        Dim source As New PackageBuilder()
        source.AddImport("Other").AddImport("Engine").AddObject("Src", "Thing", source.Properties(source.Tag("Tag", "NameProperty", source.NameRef("Alpha")), source.Tag("Ref", "ObjectProperty", BitConverter.GetBytes(-5)))).
            Write(New FileInfo(Path.Combine(_root.FullName, "Source.upk")))
        Dim export = Path.Combine(_root.FullName, "Src.Thing")
        Dim sourcePackage = PackageBuilder.Open(New FileInfo(Path.Combine(_root.FullName, "Source.upk")))
        sourcePackage.GetObject(sourcePackage.ObjectExports.Single()).GetBinaryDataExport(export).Write()
        Dim package = PackageBuilder.Open(_file)
        Dim service As New PackageDialogService(package, Me)
        Dim objects As New Packages.ObjectCollection.MainViewModel(package, service, GameProfiles.GetGames(Nothing, _root, True, False).Single().Components.First(), New ExternalStorageResolver(_root), True)
        service.ObjectManager = objects
        objects.Initialize()
        Dim data As New ObjectBinaryDataExport(export)
        data.Read()
        _answers.Enqueue(Sub(d) DirectCast(d, Packages.Dialogs.SelectImportProperties.MainViewModel).OpenCommand.Execute(Nothing))
        _answers.Enqueue(Sub(d)
                             Dim dialog = DirectCast(d, Packages.Dialogs.ImportObjects.MainViewModel)
                             Assert.False(dialog.OpenCommand.CanExecute(Nothing))
                             dialog.Names.AutoFillNullCommand.Execute(Nothing)
                             dialog.OpenCommand.Execute(Nothing)
                         End Sub)

        ' As the detail's import as copy: a new export like B, its object filled by the importer.
        Dim newExport = package.CreateObjectExportEntry(package.ObjectExports(1).Value.Clone(package))
        Dim target = package.CreateObjectAdapter(newExport)
        target.IsNew = True
        Dim importer As New ObjectImporter()
        Dim loaded = Await importer.LoadBinaryDataExport(target, data, "Src", service)
        Dim remappings = Await importer.GetImportRemappings(target, data, "Src", service)
        Assert.True(Await importer.FinalizeImport(target, data, loaded, remappings, "Src", service))
        service.ObjectExportManager.AddExport(newExport)
        service.ObjectManager.AddObject(target)
        package.Updater.UpdateObjects(objects.Save())
        package.Updater.Write(_file, CompressionFlag.None)

        package = PackageBuilder.Open(_file)
        Dim values = package.GetObject(package.ObjectExports.Single(Function(x) x.ObjectName.ToString() = "B_0")).Properties.Values
        Assert.Equal({"Tag", "Ref"}, values.Select(Function(x) x.Name))
        Assert.Equal({"Alpha", "Engine"}, values.Select(Function(x) x.ValueString))
        Assert.Equal(5, Value(package, "B"))
    End Function

    <Fact>
    Public Sub GamePatchIsSavedAndLoadedIntoThePackage()
        Dim patch As New FileInfo(Path.Combine(_root.FullName, "Edit.upkpatch"))
        Dim tab = OpenTab()
        Edit(tab, "B", 7)
        PickName("Engine", tab.SelectedPackage.Objects.Detail.EditNameCommand)
        tab.SaveGamePatch(patch)

        Dim other = OpenTab()
        other.LoadGamePatch(patch)
        other.Save()

        Dim package = PackageBuilder.Open(_file)
        Assert.Equal({"A", "Engine"}, package.ObjectExports.Select(Function(x) x.ObjectName.ToString()))
        Assert.Equal(7, Value(package, "Engine"))
    End Sub

    <Fact>
    Public Async Function RenameAloneMakesThePackageDirtyAndIsSavedAndReadBack() As Task
        Dim tab = Await OpenThroughShell()
        Dim objects = tab.SelectedPackage.Objects
        objects.SelectedItem = objects.Items.Single(Function(x) x.Name = "B")

        PickName("Engine", objects.Detail.EditNameCommand)

        Assert.True(objects.Detail.UndoCommand.CanExecute(Nothing))
        Assert.True(tab.SaveCommand.CanExecute(Nothing))
        tab.Save()
        Assert.Equal({"A", "Engine"}, (Await OpenThroughShell()).SelectedPackage.Objects.Items.Select(Function(x) x.Name))
    End Function

    <Fact>
    Public Async Function NameEditorsShowTheCurrentName() As Task
        _b.AddObject("Named", "Thing", _b.Properties(_b.Tag("Tag", "NameProperty", _b.NameRef("Alpha")), _b.Tag("Kind", "ByteProperty", _b.NameRef("KIND_A"), "EKind"))).Write(_file)
        Dim objects = (Await OpenThroughShell()).SelectedPackage.Objects
        objects.SelectedItem = objects.Items.Single(Function(x) x.Name = "Named")

        Dim editors = DirectCast(objects.Detail.Content, Objects.Properties.MainViewModel).Properties.Cast(Of NamedEditableValueViewModel)().
            Select(Function(x) DirectCast(x.Content, Objects.Properties.EditablePropertyViewModel).Content).ToArray()
        Assert.Equal("Alpha", DirectCast(editors(0), Objects.ValueEditors.SimpleTypes.NameViewModel).ValueString)
        Assert.Equal("KIND_A", DirectCast(editors(1), Objects.ValueEditors.SimpleTypes.EnumWithNameViewModel).ValueString)
    End Function

    <Fact>
    Public Async Function ImportSearchWithCapitalsFindsTheRow() As Task
        Dim [imports] = (Await OpenThroughShell()).SelectedPackage.Imports

        [imports].SearchFilter = "ENG"

        Assert.Equal({"Engine"}, [imports].Items.Select(Function(x) x.Name))
    End Function

End Class
