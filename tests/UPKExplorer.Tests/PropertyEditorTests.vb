Imports System.IO
Imports System.Linq
Imports System.Text
Imports UPK.Explorer.Packages
Imports UPK.Explorer.Packages.Objects
Imports UPK.Explorer.Packages.Objects.Properties
Imports UPK.Explorer.Packages.Objects.Properties.Arrays
Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes
Imports UPK.Explorer.Packages.Objects.ValueEditors.Structures
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core
Imports Xunit
Imports PropertiesViewModel = UPK.Explorer.Packages.Objects.Properties.MainViewModel

''' <summary>
''' Property editing: the properties of an object written by PackageBuilder, opened as the shell opens
''' it, edited through the object detail's properties tab (Properties.MainViewModel, PropertyFactory and
''' the value editors), then saved by the detail and read back from the object adapter that the save
''' gives. The test is the dialog displayer of the content dialog: a dialog picks _choice and is opened.
''' </summary>
<Collection("Busyness")>
Public Class PropertyEditorTests
    Implements IDisposable, IDialogDisplayer

    Private ReadOnly _root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "upk-props-" & Guid.NewGuid().ToString("N")))
    Private ReadOnly _file As New FileInfo(Path.Combine(_root.FullName, "Props.upk"))
    Private ReadOnly _b As New PackageBuilder()
    ''' <summary>
    ''' No constructor here, so the mode is captured at field initialisation and Open switches it.
    ''' Dispose restores it.
    ''' </summary>
    Private ReadOnly _mode As Mode = Workspace.Mode
    Private _detail As Objects.MainViewModel
    Private _object As IObjectAdapter
    Private _choice As String

    Public Sub Dispose() Implements IDisposable.Dispose
        Workspace.Mode = _mode
        _root.Delete(True)
    End Sub

    ''' <summary>Export 1 is "Target", the properties are those of export 2, in the Edit package tab.</summary>
    Private Async Function Open(ParamArray tags As Byte()()) As Task(Of PropertiesViewModel)
        ' Each test calls Open once, since it writes the file. Target (export 1) gives the object
        ' reference something to point at.
        _b.AddObject("Target", "Thing", _b.Properties()).AddObject("Subject", "Thing", _b.Properties(tags)).Write(_file)
        Workspace.Mode = Mode.Managing
        _detail = TestShell.Detail(TestShell.Tab(Of PackageCollections.MainViewModel)(Await TestShell.OpenPackageAsync(_file, Me), "Edit package"), "Subject")
        Return DirectCast(_detail.Content, PropertiesViewModel)
    End Function

    ''' <summary>Saves the object as the package's save does.</summary>
    Private Sub Save()
        ' The adapter returned by the save is kept, so Value and Written read what was saved
        ' rather than what the editors show.
        _object = _detail.Save().Adapter
    End Sub

    Private ReadOnly Property Size As Integer
        Get
            ' This is the export's size as read from the file. The Written assertions compare the
            ' saved bytes against it.
            Return _detail.ObjectExport.SerializedData.Size
        End Get
    End Property

    Private Shared Function Editor(Of T)(vm As EditableObjectDataCollectionViewModelBase, name As String) As T
        Dim row = vm.Properties.Cast(Of NamedEditableValueViewModel)().Single(Function(x) x.Name = name)
        ' T is an open type parameter, so the editor is first converted to Object; CType to T is
        ' then a conversion checked at run time.
        Return CType(CObj(DirectCast(row.Content, EditablePropertyViewModel).Content), T)
    End Function

    Private Function Value(Of T)(name As String) As T
        Return _object.Properties.Values.OfType(Of FObjectPropertyAdapter(Of T)).Single(Function(x) x.Name = name).Value
    End Function

    Private Function Pick(choice As String, command As Windows.Input.ICommand) As Task
        _choice = choice
        ' _choice is set before the command runs, because ShowDialogAsync reads it when the dialog
        ' appears.
        Return DirectCast(command, AsyncRelayCommand).ExecuteAsync()
    End Function

    Private Function Written() As Byte()
        Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
            _object.Write(writer)
            Return stream.ToArray()
        End Using
    End Function

    Private Shared Function Bytes(ParamArray values As Single()) As Byte()
        Return values.SelectMany(Function(x) BitConverter.GetBytes(x)).ToArray()
    End Function

    Private Shared Function FString(text As String) As Byte()
        ' The length counts the terminating null: "abc" is written as 4, then 'a', 'b', 'c' and 0,
        ' making 8 bytes.
        Return BitConverter.GetBytes(text.Length + 1).Concat(Encoding.ASCII.GetBytes(text & ChrW(0))).ToArray()
    End Function

    <Fact>
    Public Async Function EachEditorWritesItsEditToTheAdapter() As Task
        ' NameRef adds each name to the builder's name table, so the name pickers can offer KIND_B
        ' and Beta. The returned bytes are not needed.
        _b.NameRef("KIND_B") : _b.NameRef("Beta")
        ' Each array element is a nested property list: tag A (28 bytes) and None (8).
        Dim item = Function(a As Integer) _b.Properties(_b.Tag("A", "IntProperty", BitConverter.GetBytes(a)))
        Dim vm = Await Open(
            _b.Tag("Count", "IntProperty", BitConverter.GetBytes(7)),
            _b.Tag("Scale", "FloatProperty", Bytes(1.5)),
            _b.Tag("bOn", "BoolProperty", {}, New Byte() {0}),
            _b.Tag("Mode", "ByteProperty", {2}, "EMode"),
            _b.Tag("Kind", "ByteProperty", _b.NameRef("KIND_A"), "EKind"),
            _b.Tag("Label", "StrProperty", FString("abc")),
            _b.Tag("Tag", "NameProperty", _b.NameRef("Alpha")),
            _b.Tag("Ref", "ObjectProperty", BitConverter.GetBytes(0)),
            _b.Tag("Pos", "StructProperty", Bytes(1, 2, 3), "Vector"),
            _b.Tag("Rot", "StructProperty", Bytes(0, 0, 0), "Rotator"),
            _b.Tag("Tint", "StructProperty", {1, 2, 3, 4}, "Color"),
            _b.Tag("Glow", "StructProperty", Bytes(0, 0, 0, 1), "LinearColor"),
            _b.Tag("Inner", "StructProperty", _b.Properties(_b.Tag("S", "StrProperty", FString("x"))), "InnerStruct"),
            _b.Tag("Items", "ArrayProperty", BitConverter.GetBytes(2).Concat(item(1)).Concat(item(2)).ToArray()))

        Assert.Equal({"KIND_A", "Alpha"}, {Editor(Of EnumWithNameViewModel)(vm, "Kind").ValueString, Editor(Of NameViewModel)(vm, "Tag").ValueString})
        Editor(Of IntViewModel)(vm, "Count").IntValue = 8
        Editor(Of FloatViewModel)(vm, "Scale").FloatValue = 2.5
        Editor(Of BoolAsByteViewModel)(vm, "bOn").BoolValue = True
        Editor(Of EnumWithByteViewModel)(vm, "Mode").ByteValue = 3
        Await Pick("KIND_B", Editor(Of EnumWithNameViewModel)(vm, "Kind").EditValueCommand)
        Editor(Of StringViewModel)(vm, "Label").StringValue = "abcdef"
        Await Pick("Beta", Editor(Of NameViewModel)(vm, "Tag").EditCommand)
        Dim reference = Editor(Of ObjectReferenceViewModel)(vm, "Ref")
        Assert.True(reference.IsNull)
        ' Nothing is passed as the choice because the reference dialog answers by switching to
        ' exports. The save shows it ends on Target.
        Await Pick(Nothing, reference.EditCommand)
        Editor(Of VectorViewModel)(vm, "Pos").XValue = 4
        Editor(Of RotatorViewModel)(vm, "Rot").YawValue = 16384
        ' The text is ARGB: A FF, R 10, G 20, B 30, matching the bytes asserted below.
        Editor(Of ColorViewModel)(vm, "Tint").Color = "#FF102030"
        Editor(Of LinearColorViewModel)(vm, "Glow").RValue = 0.5
        Editor(Of StringViewModel)(Editor(Of ObjectPropertyCollectionViewModel)(vm, "Inner"), "S").StringValue = "xyz"
        Dim array = vm.Properties.Cast(Of NamedEditableValueViewModel)().Single(Function(x) x.Name = "Items").Content
        Editor(Of IntViewModel)(DirectCast(DirectCast(array, ArrayPropertyViewModel).Items(1).Content, ObjectPropertyCollectionViewModel), "A").IntValue = 5
        Assert.True(vm.IsDirty)
        ' Only the strings change size: Label "abc" to "abcdef" adds 3 bytes and S "x" to "xyz"
        ' adds 2, which makes 5.
        Assert.Equal(5, vm.SizeDiff)

        Save()

        Assert.False(vm.IsDirty)
        Assert.Equal({8, 1}, {Value(Of Integer)("Count"), Value(Of Byte)("bOn")})
        Assert.Equal(2.5F, Value(Of Single)("Scale"))
        Assert.Equal(3, Value(Of Byte)("Mode"))
        Assert.Equal({"KIND_B", "abcdef", "Beta", "Target"}, {Value(Of INameAdapter)("Kind").ToString(), Value(Of String)("Label"), Value(Of INameAdapter)("Tag").ToString(), Value(Of IObjectReferenceAdapter)("Ref").ToString()})
        Assert.Equal(4.0F, Value(Of FVector)("Pos").X)
        Assert.Equal(16384, Value(Of FRotator)("Rot").Yaw)
        Dim tint = Value(Of FColor)("Tint")
        Assert.Equal(New Byte() {&HFF, &H10, &H20, &H30}, {tint.A, tint.R, tint.G, tint.B})
        Assert.Equal(0.5F, Value(Of FLinearColor)("Glow").R)
        Assert.Equal(BitConverter.GetBytes(2).Concat(item(1)).Concat(item(5)), _object.Properties.Values.OfType(Of FObjectPropertyAdapter).Single(Function(x) x.Name = "Items").ValueAsBytes)
        ' The export still records the size read from the file, so the written object is longer by
        ' SizeDiff.
        Assert.Equal(Size + 5, Written().Length)
    End Function

    <Fact>
    Public Async Function UnicodeStringCountsTwoBytesPerCharacter() As Task
        ' A negative length marks UTF-16: -2 covers "é" and the null, 4 bytes.
        Dim vm = Await Open(_b.Tag("Label", "StrProperty", BitConverter.GetBytes(-2).Concat(Encoding.Unicode.GetBytes("é" & ChrW(0))).ToArray()))

        Editor(Of StringViewModel)(vm, "Label").StringValue = "éèê"
        Save()

        ' "éèê" plus null is 4 characters against 2, so 2 extra characters at 2 bytes each gives 4
        ' bytes.
        Assert.Equal(4, vm.SizeDiff)
        Assert.Equal("éèê", Value(Of String)("Label"))
        Assert.Equal(Size + 4, Written().Length)
    End Function

    <Fact>
    Public Async Function BoolOfAnOlderPackageIsAnInt32InTheTag() As Task
        ' At this file version the bool's value is 4 bytes in the tag. Reading Count correctly
        ' afterwards shows those 4 bytes were consumed.
        _b.FileVersion = 600
        Dim vm = Await Open(_b.Tag("bOn", "BoolProperty", {}, BitConverter.GetBytes(0)), _b.Tag("Count", "IntProperty", BitConverter.GetBytes(7)))

        Editor(Of BoolAsInt32ViewModel)(vm, "bOn").BoolValue = True
        Save()

        Assert.Equal(1, Value(Of Integer)("bOn"))
        Assert.Equal(Size, Written().Length)
        Assert.Equal(7, Value(Of Integer)("Count"))
    End Function

    ''' <summary>The colour is saved once, so that the object's adapter is at hand after the failed save.</summary>
    <Fact>
    Public Async Function InvalidColorTextLeavesTheColorUnchanged() As Task
        Dim vm = Await Open(_b.Tag("Tint", "StructProperty", {1, 2, 3, 4}, "Color"), _b.Tag("Glow", "StructProperty", Bytes(0, 0, 0, 1), "LinearColor"))
        Dim glow = Editor(Of LinearColorViewModel)(vm, "Glow")
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() glow.Color = "#80FF")
        ' The failed text leaves the glow as it was read, A 1.0 from the fourth float, and not
        ' dirty.
        Assert.Equal(("#FF000000", 1.0F, False), (glow.Color, glow.AValue, glow.IsDirty))

        Dim tint = Editor(Of ColorViewModel)(vm, "Tint")
        tint.Color = "#FF102030"
        Save()

        ' The setter accepts this text without an error; the failure only surfaces when the object
        ' is saved.
        tint.Color = "#12"

        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() _detail.Save())
        Assert.Equal(&H10, Value(Of FColor)("Tint").R)
    End Function

    Public Function ShowDialogAsync(dialog As DialogViewModelBase) As Task Implements IDialogDisplayer.ShowDialogAsync
        ' Only the name picker and the reference picker are expected; any other dialog fails the
        ' cast and the test.
        Dim names = TryCast(dialog, Packages.Dialogs.SelectNameViewModel)
        If names IsNot Nothing Then
            names.SelectedItem = names.Items.Single(Function(x) x.Value = _choice)
            names.OpenCommand.Execute(Nothing)
        Else
            Dim references = DirectCast(dialog, Packages.Dialogs.SelectObjectReferenceViewModel)
            references.IsExport = True
            references.OpenCommand.Execute(Nothing)
        End If
        Return Task.CompletedTask
    End Function

End Class
