Imports System.IO
Imports System.Linq
Imports UPK.Explorer.Packages
Imports UPK.Explorer.Packages.Dialogs
Imports UPK.Explorer.Packages.Objects
Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports Xunit
Imports EditTab = UPK.Explorer.PackageCollections.MainViewModel

''' <summary>
''' Package editing and the object detail: a package written by PackageBuilder (imports Core, Texture2D,
''' Thing, Engine; exports A and B of class Thing, each with an IntProperty N), opened as the shell
''' opens it, edited through the Edit package tab and its dialogs, saved and opened again. The test is
''' the dialog displayer: each dialog shown runs the next queued answer. The object detail's undo, data
''' export and import commands show file dialogs and MessageBoxes, which cannot run here.
''' </summary>
<Collection("Busyness")>
Public Class PackageEditTests
    Implements IDisposable, IDialogDisplayer

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own temporary folder;
    ''' Dispose deletes it with everything written into it, the patch file included.
    ''' </summary>
    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-edit-" & Guid.NewGuid().ToString("N")))
    Private ReadOnly _file As New FileInfo(Path.Combine(_root.FullName, "Edit.upk"))
    Private ReadOnly _b As New PackageBuilder()
    Private ReadOnly _answers As New Queue(Of Action(Of DialogViewModelBase))
    ''' <summary>
    ''' Captured when the field is initialised, before the constructor switches the global mode to
    ''' Managing, so that Dispose can put it back; the Busyness collection keeps these tests from
    ''' running alongside the other tests that change it.
    ''' </summary>
    Private ReadOnly _mode As Mode = Workspace.Mode

    Public Sub New()
        Workspace.Mode = Mode.Managing
        ' Imports come out as Core, Texture2D, Thing and Engine, at indexes 0 to 3 in the view;
        ' exports are A (1) and B (2), each 40 bytes: net index 4, the N tag 28, None 8.
        _b.AddImport("Engine").AddObject("A", "Thing", N(3)).AddObject("B", "Thing", N(5)).Write(_file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Workspace.Mode = _mode
        _root.Delete(True)
    End Sub

    ''' <summary>
    ''' The tag's header is two name references (8 bytes each), a size and an array index, followed
    ''' by the 4-byte value, making 28 bytes. Properties then appends None.
    ''' </summary>
    Private Function N(value As Integer) As Byte()
        Return _b.Properties(_b.Tag("N", "IntProperty", BitConverter.GetBytes(value)))
    End Function

    Private Async Function OpenTab() As Task(Of EditTab)
        ' Each call opens the file from disk again, so a second call reads back what an earlier
        ' tab saved. Me is passed so that every dialog comes back to ShowDialogAsync.
        Return TestShell.Tab(Of EditTab)(Await TestShell.OpenPackageAsync(_file, Me), "Edit package")
    End Function

    ''' <summary>The editor of N in the detail's properties tab.</summary>
    Private Shared Function NEditor(detail As Objects.MainViewModel) As IntViewModel
        ' Single relies on the object holding exactly one property, N. Single throws if the row is
        ' missing or if there is more than one.
        Dim row = DirectCast(detail.Content, Objects.Properties.MainViewModel).Properties.Cast(Of NamedEditableValueViewModel)().Single()
        Return DirectCast(DirectCast(row.Content, Objects.Properties.EditablePropertyViewModel).Content, IntViewModel)
    End Function

    Public Function ShowDialogAsync(dialog As DialogViewModelBase) As Task Implements IDialogDisplayer.ShowDialogAsync
        ' Answers run in the order the dialogs appear. If a dialog appears with no answer queued,
        ' Dequeue throws, and the test fails.
        _answers.Dequeue()(dialog)
        Return Task.CompletedTask
    End Function

    Private Shared Sub Run(command As Windows.Input.ICommand)
        ' Waiting here means the command, and any dialog answer it runs, has finished before the
        ' test moves to the next step.
        DirectCast(command, AsyncRelayCommand).ExecuteAsync().Wait()
    End Sub

    ''' <summary>The name picker that the command opens picks name.</summary>
    Private Sub PickName(name As String, command As Windows.Input.ICommand)
        ' The answer is queued before the command runs, so it is the next one dequeued when the
        ' command shows its name picker.
        _answers.Enqueue(Sub(d)
                             Dim names = DirectCast(d, SelectNameViewModel)
                             names.SelectedItem = names.Items.Single(Function(x) x.Value = name)
                             names.OpenCommand.Execute(Nothing)
                         End Sub)
        Run(command)
    End Sub

    <Fact>
    Public Async Function ImportEntryIsAddedWithThePickersThenUndone() As Task
        Dim vm = (Await OpenTab()).SelectedPackage.Imports
        ' The creation dialog's answer runs four commands of its own. Each queues its answer just
        ' before it runs, and the outer answer has already been dequeued, so each nested dialog
        ' receives the right answer.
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
                                                  ' The assertion below expects Engine as owner, so
                                                  ' the list's selection must survive the switch to
                                                  ' null and back to import.
                                                  owner.IsNull = True
                                                  owner.IsImport = True
                                                  owner.OpenCommand.Execute(Nothing)
                                              End Sub)
                             Run(dialog.EditOwnerCommand)
                             dialog.OpenCommand.Execute(Nothing)
                         End Sub)

        Run(vm.AddItemCommand)

        Dim row = vm.Items.Last()
        ' Index 4 follows the four existing imports at 0 to 3. RootTypeName is Package because
        ' that is the class of the Engine import.
        Assert.Equal({"4", "Core", "Class", "B", "Import", "Engine", "Package"}, {row.Index.ToString(), row.PackageName, row.TypeName, row.Name, row.OwnerType, row.OwnerName, row.RootTypeName})
        Assert.Equal({True, True}, {row.IsNew, vm.IsOversized})
        ' 28 bytes is one import record: class package name 8, class name 8, outer 4, object name
        ' 8.
        Assert.Equal((1, 28), (vm.IsDirtyCount, vm.SizeDiff))

        row.UndoCommand.Execute(Nothing)

        Assert.Equal(4, vm.Items.Count())
        Assert.Equal((0, 0), (vm.IsDirtyCount, vm.SizeDiff))
    End Function

    <Fact>
    Public Async Function EditedImportEntryIsSavedAndReadBack() As Task
        Dim tab = Await OpenTab()
        Dim row = tab.SelectedPackage.Imports.Items.Single(Function(x) x.Name = "Engine")
        _answers.Enqueue(Sub(d)
                             Dim dialog = DirectCast(d, CreateObjectImportViewModel)
                             ' Thing can be picked because it is already in the name table as a
                             ' class name. After saving, it is read back as the name of the import
                             ' at index 3.
                             PickName("Thing", dialog.EditNameCommand)
                             dialog.OpenCommand.Execute(Nothing)
                         End Sub)

        Run(row.EditCommand)
        tab.Save()

        Assert.Equal("Thing", (Await OpenTab()).SelectedPackage.Imports.Items.Single(Function(x) x.Index = 3).Name)
        ' The first tab's package is checked, not the reopened one, to show that Save clears its
        ' dirty state.
        Assert.False(tab.SelectedPackage.IsDirty)
    End Function

    <Fact>
    Public Async Function EditedRenamedAndDeletedObjectsAreSavedAndReadBack() As Task
        Dim tab = Await OpenTab()
        Dim b = TestShell.Detail(tab, "B")
        NEditor(b).IntValue = 42
        PickName("Engine", b.EditNameCommand)
        TestShell.Detail(tab, "A").DeleteCommand.Execute(Nothing)
        ' Both A (deleted) and B (value changed and renamed) count as dirty.
        Assert.Equal(2, tab.SelectedPackage.Objects.IsDirtyCount)

        tab.Save()

        Dim saved = Await OpenTab()
        Dim objects = saved.SelectedPackage.Objects
        Assert.Equal({"A", "Engine"}, objects.Items.Select(Function(x) x.Name))
        ' A is still listed after the save, but its export now has 0 bytes of serialised data.
        Assert.Equal((0, 42), (objects.Items.First().ObjectExport.SerializedData.Size, NEditor(TestShell.Detail(saved, "Engine")).IntValue))
        Assert.Equal(0, tab.SelectedPackage.Objects.IsDirtyCount)
    End Function

    <Fact>
    Public Async Function ObjectTreeGroupsByOuterAndFilters() As Task
        ' The builder already holds A and B from the constructor, so this rewrite makes four
        ' exports. Inner's outer is export 3, Group.
        _b.AddObject("Group", "Package", _b.Properties()).AddObject("Inner", "Thing", N(1), "Group").Write(_file)
        Dim objects = (Await OpenTab()).SelectedPackage.Objects

        Assert.Equal({"A", "B", "Group"}, objects.RootItems.Select(Function(x) x.Name))
        Assert.Equal({"A", "B", "Group"}, objects.Items.Select(Function(x) x.Name))
        objects.RootItems.Last().IsExpanded = True
        Assert.Equal({"A", "B", "Group", "Inner"}, objects.Items.Select(Function(x) x.Name))
        Assert.Equal(1, objects.Items.Last().Level)

        objects.RootItems.Last().IsExpanded = False
        objects.TypeSearchFilter = "thing"
        ' Inner is still found while Group is collapsed. The lower-case filters still match the
        ' class Thing and the path beginning with Group.
        objects.SearchFilter = "group."
        Assert.Equal({"Inner"}, objects.Items.Select(Function(x) x.Name))
        objects.SearchFilter = Nothing
        objects.TypeSearchFilter = "Pack"
        objects.ExactTypeMatch = True
        ' Exact matching against "Pack" finds no class, so nothing is listed.
        Assert.Empty(objects.Items)
    End Function

    <Fact>
    Public Async Function GamePatchIsSavedAndLoadedIntoThePackage() As Task
        Dim patch As New FileInfo(Path.Combine(_root.FullName, "Edit.upkpatch"))
        Dim tab = Await OpenTab()
        Dim b = TestShell.Detail(tab, "B")
        NEditor(b).IntValue = 7
        PickName("Engine", b.EditNameCommand)
        tab.SaveGamePatch(patch)

        ' This tab opens the file as it still is on disk, since the first tab was never saved. The
        ' patch alone carries the edit and the rename.
        Dim other = Await OpenTab()
        other.LoadGamePatch(patch)
        other.Save()

        Dim saved = Await OpenTab()
        Assert.Equal({"A", "Engine"}, saved.SelectedPackage.Objects.Items.Select(Function(x) x.Name))
        Assert.Equal(7, NEditor(TestShell.Detail(saved, "Engine")).IntValue)
    End Function

    <Fact>
    Public Async Function RenameAloneMakesThePackageDirtyAndIsSavedAndReadBack() As Task
        Dim tab = Await OpenTab()
        Dim b = TestShell.Detail(tab, "B")

        PickName("Engine", b.EditNameCommand)

        Assert.True(b.UndoCommand.CanExecute(Nothing))
        Assert.True(tab.SaveCommand.CanExecute(Nothing))
        tab.Save()
        Assert.Equal({"A", "Engine"}, (Await OpenTab()).SelectedPackage.Objects.Items.Select(Function(x) x.Name))
    End Function

    <Fact>
    Public Async Function ImportSearchWithCapitalsFindsTheRow() As Task
        Dim [imports] = (Await OpenTab()).SelectedPackage.Imports

        [imports].SearchFilter = "ENG"

        Assert.Equal({"Engine"}, [imports].Items.Select(Function(x) x.Name))
    End Function

End Class
