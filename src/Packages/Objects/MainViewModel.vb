' Shows one exported object of a package and edits it: the constructors capture the export and its
' adapter, and Reload builds a properties view model, a list of editable object data view models
' and the tabs that show them. The class of the object decides which tabs appear and whether
' import runs without a warning. Child view models raise PropertyChanged, and the handlers here
' turn that into the object's IsDirty and SizeDiff. The commands rename, delete, export to a
' binary file, import over the object or into a new copy, and undo. Save then gathers the edits
' into an ObjectUpdateResult. Reload has to run before Save, UpdateIsDirty or CanImport, because
' each of them reads the properties view model that Reload creates.
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Input
Imports UPK.Explorer.Packages.Objects.Properties
Imports UPK.Explorer.Services
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Core
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Materials
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.GamePatches
Imports UPK.Utils.IO.Readers

Namespace Packages.Objects
Public Class MainViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' The game component, object adapter and storage resolver are set only by the adapter
    ''' constructor; the error-message constructor leaves them Nothing.
    ''' </summary>
    Private ReadOnly _gameComponent As IGameComponent
    Private ReadOnly _dialogService As IPackageDialogService
    Private ReadOnly _objectExport As IObjectExportAdapter
    Private ReadOnly _objectAdapter As IObjectAdapter
    Private ReadOnly _externalStorageResolver As IExternalStorageResolver

    ''' <summary>
    ''' The class name is read once at construction. The import file filter and the class check in
    ''' LoadImportFile use it.
    ''' </summary>
    Private ReadOnly _className As String

    Private ReadOnly _isSinglePackage As Boolean

    ''' <summary>
    ''' Reload replaces this list and DisposeTabs sets it to Nothing, so readers such as SizeDiff
    ''' and UpdateIsDirty test for Nothing first.
    ''' </summary>
    Private _objectData As New List(Of EditableObjectDataCollectionViewModelBase)
    ''' <summary>
    ''' Nothing means the object loaded without error; HasError is derived from it.
    ''' </summary>
    Private _errorMessage As String = Nothing
    ''' <summary>
    ''' Stays Nothing until Reload runs, and only the adapter constructor calls Reload.
    ''' </summary>
    Private _properties As Properties.MainViewModel

    ''' <summary>
    ''' Shared by both public constructors. It checks the arguments, starts the current data size
    ''' equal to the original so the data part of SizeDiff begins at zero, and creates every
    ''' command.
    ''' </summary>
    Private Sub New(value As IObjectExportAdapter,
                    dialogService As IPackageDialogService,
                    isSinglePackage As Boolean)
        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
        If dialogService Is Nothing Then Throw New ArgumentNullException(NameOf(dialogService))

        Me._objectExport = value
        Me._dialogService = dialogService
        ' For a serialized size of 1000, both sizes start at 1000 and the data part of SizeDiff is
        ' 0 until an import or patch changes _dataSize.
        Me._originalDataSize = Me._objectExport.SerializedData.Size
        Me._dataSize = Me._originalDataSize

        Me._className = Me._objectExport.ClassName.ToString()
        Me._isSinglePackage = isSinglePackage

        Me._EditNameCommand = New AsyncRelayCommand(AddressOf EditNameCommandExecuteAsync, AddressOf EditNameCommandCanExecute)
        Me._ImportCommand = New AsyncRelayCommand(AddressOf ImportCommandExecuteAsync, AddressOf ImportCommandExecuteCanExecute)
        Me._ImportCopyCommand = New AsyncRelayCommand(AddressOf ImportCopyCommandExecuteAsync, AddressOf ImportCopyCommandExecuteCanExecute)
        Me._ExportCommand = New AsyncRelayCommand(AddressOf ExportCommandExecuteAsync, AddressOf ExportCommandExecuteCanExecute)
        Me._UndoCommand = New AsyncRelayCommand(AddressOf UndoCommandExecuteAsync, AddressOf UndoCommandExecuteCanExecute)
        Me._DeleteCommand = New RelayCommand(AddressOf DeleteCommandExecute, AddressOf DeleteCommandExecuteCanExecute)
    End Sub

    ''' <summary>
    ''' Builds an object that failed to load. With no adapter and no Reload, HasError is true
    ''' whenever the message is not Nothing, and that blocks Import and Export.
    ''' </summary>
    Public Sub New(value As IObjectExportAdapter,
                   dialogService As IPackageDialogService,
                   errorMessage As String,
                   isSinglePackage As Boolean)
        MyClass.New(value, dialogService, isSinglePackage)
        Me._errorMessage = errorMessage
    End Sub

    Private ReadOnly _package As IPackageAdapter
    ''' <summary>
    ''' Main constructor for a loaded or newly created object adapter, with the package and game
    ''' context it needs to build tabs.
    ''' </summary>
    Public Sub New(package As IPackageAdapter,
                   value As IObjectAdapter,
                   dialogService As IPackageDialogService,
                   gameComponent As IGameComponent,
                   externalStorageResolver As IExternalStorageResolver,
                   isSinglePackage As Boolean)
        ' A null adapter passes Nothing through the null-conditional, so the private constructor
        ' throws for the value argument before the check below runs.
        MyClass.New(value?.ExportObject, dialogService, isSinglePackage)

        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
        If gameComponent Is Nothing Then Throw New ArgumentNullException(NameOf(gameComponent))

        Me._objectAdapter = value

        Me._package = package
        Me._gameComponent = gameComponent
        Me._externalStorageResolver = externalStorageResolver

        ' This runs after the adapter, package and game component are set, because Reload reads
        ' all of them to pick and build the tabs.
        Me.Reload()

        ' A new object has no original data, so its whole size counts as growth. For example, a
        ' calculated 1200 bytes makes the data part of SizeDiff +1200. _isImported is set after
        ' Reload because Reload clears it.
        If value.IsNew Then
            Me._originalDataSize = 0
            Me.IsDirty = True
            Me._isImported = True
            Me.UpdateSizeDiff()
        End If
    End Sub

#Region "Commands"
    Private ReadOnly _EditNameCommand As ICommand
    Public ReadOnly Property EditNameCommand As ICommand
        Get
            Return Me._EditNameCommand
        End Get
    End Property

    Private ReadOnly _ImportCommand As ICommand
    Public ReadOnly Property ImportCommand As ICommand
        Get
            Return Me._ImportCommand
        End Get
    End Property

    Private ReadOnly _ImportCopyCommand As ICommand
    Public ReadOnly Property ImportCopyCommand As ICommand
        Get
            Return Me._ImportCopyCommand
        End Get
    End Property

    Private ReadOnly _ExportCommand As ICommand
    Public ReadOnly Property ExportCommand As ICommand
        Get
            Return Me._ExportCommand
        End Get
    End Property

    Private ReadOnly _UndoCommand As ICommand
    Public ReadOnly Property UndoCommand As ICommand
        Get
            Return Me._UndoCommand
        End Get
    End Property

    Private ReadOnly _DeleteCommand As ICommand
    Public ReadOnly Property DeleteCommand As ICommand
        Get
            Return Me._DeleteCommand
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Fetched from the service locator on every access, not cached.
    ''' </summary>
    Private ReadOnly Property Busyness As IBusynessService
        Get
            Return ServiceLocator.Instance.GetService(Of IBusynessService)()
        End Get
    End Property

    ''' <summary>
    ''' Set only inside Reload, which raises the change notification itself.
    ''' </summary>
    Public ReadOnly Property HasTabs As Boolean

    Public ReadOnly Property IsSinglePackage As Boolean
        Get
            Return Me._isSinglePackage
        End Get
    End Property


    Private _tabItems As List(Of LazyTabItemViewModel)
    ''' <summary>
    ''' Nothing between DisposeTabs and the end of Reload, and after disposal.
    ''' </summary>
    Public ReadOnly Property TabItems As IEnumerable(Of LazyTabItemViewModel)
        Get
            Return Me._tabItems
        End Get
    End Property

    Private _selectedTabItem As LazyTabItemViewModel
    Public Property SelectedTabItem As LazyTabItemViewModel
        Get
            Return MyClass._selectedTabItem
        End Get
        Set(ByVal value As LazyTabItemViewModel)
            ' The reference check keeps notifications from firing when the same tab is assigned
            ' again.
            If Not Object.ReferenceEquals(value, MyClass._selectedTabItem) Then
                MyClass._selectedTabItem = value
                OnPropertyChanged(NameOf(SelectedTabItem))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The first tab's content, or Nothing when there are no tabs or the list is disposed.
    ''' </summary>
    Public ReadOnly Property Content As ViewModelBase
        Get
            Return Me._tabItems?.FirstOrDefault()?.Content
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return Me._objectExport.ObjectName.ToString()
        End Get
    End Property

    Public ReadOnly Property Type As String
        Get
            Return Me._objectExport.ClassName
        End Get
    End Property

    Public ReadOnly Property HasError As Boolean
        Get
            Return Not Me._errorMessage Is Nothing
        End Get
    End Property

    Public Property ErrorMessage As String
        Get
            Return MyClass._errorMessage
        End Get
        Private Set(ByVal value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so switching
            ' between them raises no notification.
            If value <> MyClass._errorMessage Then
                MyClass._errorMessage = value
                OnPropertyChanged(NameOf(ErrorMessage))
                OnPropertyChanged(NameOf(HasError))
            End If
        End Set
    End Property

    ''' <summary>
    ''' _originalDataSize is the size of the data as stored, or 0 for a new object; _dataSize
    ''' changes only on import, game patch load or ReloadOriginal.
    ''' </summary>
    Private _originalDataSize As Integer
    Private _dataSize As Integer
    Public ReadOnly Property SizeDiff As Integer
        Get
            ' This is the data size change plus the properties and object data size changes. For
            ' example, original 1000, current 1500 and properties +16 give 516. Before the first
            ' Reload there are no properties, so only the data part counts.
            Return (Me._dataSize - Me._originalDataSize) + (If(Me._properties Is Nothing, 0, Me._properties.SizeDiff)) +
                (If(Me._objectData Is Nothing, 0, Me._objectData.Sum(Function(x) x.SizeDiff)))
        End Get
    End Property

    Private _isDirty As Boolean
    Public Property IsDirty As Boolean
        Get
            Return Me._isDirty
        End Get
        Set(value As Boolean)
            If value <> Me._isDirty Then
                Me._isDirty = value
                OnPropertyChanged(NameOf(IsDirty))
            End If
        End Set
    End Property

    Private _markedAsDeleted As Boolean
    ''' <summary>
    ''' Set by the delete command and cleared by ReloadOriginal. Save passes it into the update
    ''' result, so the deletion takes effect only when saved.
    ''' </summary>
    Public Property MarkedAsDeleted As Boolean
        Get
            Return Me._markedAsDeleted
        End Get
        Set(value As Boolean)
            If value <> Me._markedAsDeleted Then
                Me._markedAsDeleted = value
                OnPropertyChanged(NameOf(MarkedAsDeleted))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Zero when the object was built with only an error message and so has no adapter.
    ''' </summary>
    Public ReadOnly Property ExtraDataSize As Long
        Get
            Return If(Me._objectAdapter Is Nothing, 0, Me._objectAdapter.ExtraDataSize)
        End Get
    End Property

    Public ReadOnly Property IsNew As Boolean
        Get
            Return If(Me._objectAdapter Is Nothing, False, Me._objectAdapter.IsNew)
        End Get
    End Property

    Public ReadOnly Property ObjectExport As IObjectExportAdapter
        Get
            Return Me._objectExport
        End Get
    End Property

    ''' <summary>
    ''' Save pushes pending edits into the adapter before the patch entry is read. IsDirty is forced
    ''' on afterwards so a later Save still produces a result.
    ''' </summary>
    Public Function GetPackagePatchEntry() As ObjectUpdate
        Save()
        Me.IsDirty = True
        Return Me._objectAdapter.GetPackagePatchEntry()
    End Function

    ''' <summary>
    ''' Applies a game patch update with the package's name provider and the given remapper, then
    ''' measures the new data size for the package profile. Tabs are rebuilt afterwards so they show
    ''' the patched data. _isImported is set after Reload, which clears it, so the patch counts
    ''' toward the table update.
    ''' </summary>
    Public Sub LoadGamePatch(update As ObjectUpdate, refRemapper As IReferenceRemapper)
        Me._objectAdapter.LoadObjectUpdate(update, Me._package.Names.NameProvider, refRemapper)
        Me._dataSize = _objectAdapter.GetCalculatedLocalDataSize(Me._package.Profile)
        Me.Reload()
        Me._isImported = True
        Me.IsDirty = True
    End Sub


    ''' <summary>
    ''' Returns Nothing when the object is not dirty. It does not clear IsDirty, so calling it twice
    ''' returns two results.
    ''' </summary>
    Public Function Save() As ObjectUpdateResult
        If Me.IsDirty Then
            ' All data is loaded into the adapter before any child view model writes to it.
            Me._objectAdapter.LoadAllData()

            ' The properties' size difference is taken before Save runs on the properties view
            ' model.
            Dim propSizeDiff = Me._properties.SizeDiff

            ' The table must be updated when properties changed or data was imported; a dirty
            ' object data child below also turns this on.
            Dim mustUpdateToc = Me._properties.IsDirty OrElse Me._isImported

            If Me._properties.IsDirty Then
                Me._properties.Save()
            End If

            If Not Me._objectData Is Nothing Then
                For Each data As EditableObjectDataCollectionViewModelBase In Me._objectData
                    If data.IsDirty Then
                        data.Save()

                        mustUpdateToc = True
                    End If
                Next
            End If

            Me._objectAdapter.MarkedAsUpdated = True

            ' The last two arguments are the old and new sizes. With original 1000 and SizeDiff
            ' 516, the new size is 1516.
            Return New ObjectUpdateResult(Me._objectAdapter,
                                          Me._isRenamed,
                                          mustUpdateToc,
                                          Me.MarkedAsDeleted,
                                          propSizeDiff,
                                          Me._originalDataSize,
                                          Me._originalDataSize + Me.SizeDiff)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Shows the object's id, not its display name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me._objectExport.ObjectId.ToString()
    End Function

    Protected Overrides Sub OnDispose()
        DisposeTabs()

        MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Called from both child change handlers, so it assumes Reload has already created the
    ''' properties view model.
    ''' </summary>
    Private Sub UpdateIsDirty()
        ' The import or rename flag or dirty properties keep the object dirty. Otherwise the flag
        ' follows the object data, so it clears again once every child is clean.
        Me.IsDirty = If(Me._properties.IsDirty OrElse Me._isImported OrElse Me._isRenamed,
                        True,
                        (If(Me._objectData Is Nothing,
                            False,
                            Me._objectData.Any(Function(x) x.IsDirty))))
    End Sub

    ''' <summary>
    ''' SizeDiff is computed on each read, so a notification is enough to refresh it.
    ''' </summary>
    Private Sub UpdateSizeDiff()
        OnPropertyChanged(NameOf(SizeDiff))
    End Sub

    ''' <summary>
    ''' Opens the name picker on the current name index and suffix. Only a confirmed dialog with a
    ''' selected name renames the export through the export manager. _isRenamed then keeps the
    ''' object dirty in UpdateIsDirty even after every child is clean.
    ''' </summary>
    Private Async Function EditNameCommandExecuteAsync() As Task
        Dim nameIndex = _objectExport.ObjectName.NameIndex
        Dim vm = _dialogService.CreateSelectNameViewModel(nameIndex.NameIndex, nameIndex.Suffix)
        Await _dialogService.ShowDialogAsync(vm)

        If Not vm.IsCancelled Then
            If Not vm.SelectedItem Is Nothing Then
                Dim newName As New UNameIndex With {.NameIndex = vm.SelectedItem.Index, .Suffix = vm.Suffix}
                _dialogService.ObjectExportManager.RenameExport(_objectExport, newName)
                _isRenamed = True
                Me.IsDirty = True

                OnPropertyChanged(NameOf(Name))
            End If
        End If
    End Function

    Private Function EditNameCommandCanExecute() As Boolean
        Return Not Busyness.IsBusy
    End Function

    ''' <summary>
    ''' CanImport also gates export, so an object with unsupported data asks the user before it can
    ''' be written out.
    ''' </summary>
    Private Async Function ExportCommandExecuteAsync() As Task
        Try
            If Me.CanImport Then
                ' The class name is used as the file extension, so a Texture2D is saved as a
                ' .Texture2D file in the workspace export folder.
                Dim fileType = _objectExport.ClassName.ToString()
                Dim ext = $".{fileType}"

                Dim d As New CommonSaveFileDialog() With
                    {
                    .Title = $"Save {fileType}",
                    .InitialDirectory = Workspace.GetExportBinaryDataFolderPath(_gameComponent),
                    .DefaultFileName = _objectAdapter.ObjectId.GetFileName(ext)
                    }

                d.Filters.Add(New CommonFileDialogFilter($"{fileType} export data", ext))
                d.DefaultExtension = ext

                Dim result = d.ShowDialog()

                If result = CommonFileDialogResult.Ok Then
                    Busyness.SetBusyness($"Exporting {fileType}...")

                    ' The binary export is written on a worker thread while the busyness service
                    ' shows progress.
                    Await Task.Run(Sub()
                                       _objectAdapter.GetBinaryDataExport(d.FileName).Write()
                                   End Sub)

                    Busyness.SetIdleness()
                End If
            End If

        Catch e As Exception
            MessageBox.Show(e.Message &
                            Environment.NewLine &
                            e.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
        End Try
    End Function

    ''' <summary>
    ''' A new object is undone by removing it from the package. An existing one is reread from the
    ''' package on a worker thread, then its tabs are rebuilt.
    ''' </summary>
    Private Async Function UndoCommandExecuteAsync() As Task
        Try
            If Me.IsNew Then
                Busyness.SetBusyness("Deleting....")

                Await Task.Run(AddressOf Me.DeleteNew)
            Else
                Busyness.SetBusyness("Reloading....")

                Await Task.Run(AddressOf Me.ReloadOriginal)

                ' Reload runs after the await, back on the caller's context, because it replaces
                ' the tab view models.
                Me.Reload()
            End If

        Catch e As Exception
            MessageBox.Show(e.Message &
                            Environment.NewLine &
                            e.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
        End Try
    End Function

    Private Function ExportCommandExecuteCanExecute() As Boolean
        ' Export needs a clean, error-free object that already exists in the package.
        Return (Not Me.Busyness.IsBusy) AndAlso (Not Me.IsDirty) AndAlso (Not Me.HasError) AndAlso (Not Me.IsNew)
    End Function


    Private Function UndoCommandExecuteCanExecute() As Boolean
        ' Undo is offered for any dirty object and for any new object, even when the new object
        ' has no further edits.
        Return (Not Busyness.IsBusy) AndAlso (Me.IsDirty OrElse Me.IsNew)
    End Function

    ''' <summary>
    ''' The export is only marked as deleted through the manager. ReloadOriginal can restore it
    ''' until Save carries the deletion.
    ''' </summary>
    Private Sub DeleteCommandExecute()
        MyClass._dialogService.ObjectExportManager.DeleteExport(MyClass._objectExport)
        Me.MarkedAsDeleted = True
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' Removes the new object from both the export manager and the object manager, because the
    ''' import copy command added it to both.
    ''' </summary>
    Private Sub DeleteNew()
        _dialogService.ObjectExportManager.RemoveExport(Me._objectExport)
        _dialogService.ObjectManager.RemoveObject(Me._objectAdapter)
    End Sub

    ''' <summary>
    ''' Restores a deleted export, clears the adapter's data and reads it again from its stored
    ''' offset. It then resets the data size and flags, so the object reads as clean.
    ''' </summary>
    Private Sub ReloadOriginal()
        If MyClass.MarkedAsDeleted Then
            _dialogService.ObjectExportManager.RestoreExport(_objectExport)
        End If

        _objectAdapter.ClearData()

        Using reader = _package.CreateReader(_objectAdapter.ExportObject.SerializedData.Offset)
            _objectAdapter.Read(reader, _package.Profile)
        End Using

        ' Only the data size is reset here. The properties and object data sizes start fresh when
        ' Reload builds new view models.
        _dataSize = Me._originalDataSize

        Me.MarkedAsDeleted = False
        Me.IsDirty = False
        Me.UpdateSizeDiff()
    End Sub

    Private Function DeleteCommandExecuteCanExecute() As Boolean
        ' A new object cannot be deleted this way; its undo removes it.
        Return (Not Busyness.IsBusy) AndAlso (Not Me.MarkedAsDeleted) AndAlso (Not Me.IsNew)
    End Function

    ''' <summary>
    ''' Set by Reload for each class branch and cleared when building the tabs throws.
    ''' </summary>
    Private _canImport As Boolean
    ''' <summary>
    ''' Supported classes pass straight through. Otherwise the user is warned with the size of the
    ''' serialized property data, and only OK lets the operation go on.
    ''' </summary>
    Private Function CanImport() As Boolean
        Return If(Me._canImport,
                  True,
                  MessageBox.Show($"This object contains {Me._properties.SerializedDataSize}B of unsupported data." & Environment.NewLine &
                                  "This data might contain references and data offsets that will not be remapped properly." & Environment.NewLine &
                                  "It is possible it will only work if exported/imported within the same package.", "Unsupported data",
                                  MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) = MessageBoxResult.OK)
    End Function

    ''' <summary>
    ''' Result is nullable because the WPF OpenFileDialog returns Nothing, False or True from
    ''' ShowDialog.
    ''' </summary>
    Private Class ImportDialogResult
        Public Property Result As Boolean?
        Public Property FileName As String
        Public Property ObjectName As String
    End Class

    ''' <summary>
    ''' Builds the object name from the file name. For example, "Pkg.Group.Tex.Texture2D" loses its
    ''' extension to give "Pkg.Group.Tex", and the dots become backslashes to give "Pkg\Group\Tex".
    ''' </summary>
    Private Function ShowImportDialog() As ImportDialogResult
        Dim d As New OpenFileDialog With
            {
            .Title = $"Select {Me._className} file",
            .InitialDirectory = Workspace.GetExportBinaryDataFolderPath(Me._gameComponent)
            }

        ' The With block holds the pattern string so the filter can use it twice.
        With $"*.{Me._className}"
            d.Filter = $"{Me._className} export ({ .ToString()})|{.ToString()}|All files (*.*)|*.*"
        End With

        Return New ImportDialogResult() With {.Result = d.ShowDialog(),
                                              .FileName = d.FileName,
                                              .ObjectName = System.IO.Path.GetFileNameWithoutExtension(d.FileName).Replace(".", "\")}
    End Function

    Private _isImported As Boolean
    Private _isRenamed As Boolean
    ''' <summary>
    ''' Drops the old tabs and object data, notifies the view that they are gone, then builds a new
    ''' properties view model and new class-specific tabs. It ends by clearing the import flag and
    ''' selecting the first tab.
    ''' </summary>
    Private Sub Reload()
        DisposeTabs()

        OnPropertyChanged(NameOf(Content))
        OnPropertyChanged(NameOf(Me.TabItems))

        ' The selection is cleared so it never points at a tab that was just disposed.
        Me.SelectedTabItem = Nothing

        Me._properties = New Properties.MainViewModel(Me._objectAdapter, Me._dialogService)
        ' The handler forwards dirty and size changes from the properties view model; DisposeTabs
        ' removes it on the next Reload.
        AddHandler Me._properties.PropertyChanged, AddressOf Me.OnPropertiesPropertyChanged

        Me._objectData = New List(Of EditableObjectDataCollectionViewModelBase)

        Try
            Me._tabItems = New List(Of LazyTabItemViewModel)

            ' Objects whose id matches the class's default group path take the last branch with
            ' only a properties tab, so they get no preview.
            If Me._objectAdapter.ExportObject.ClassName = UConstants.Texture2D AndAlso
                Me._objectAdapter.Id <> UConstants.DefaultTexture2DGroupPath Then 'Do not show preview of ALL files

                Dim texture = CType(Me._objectAdapter, ITexture2DAdapter)
                ' The tab is given a factory function, and the mipmap view model is built and
                ' initialized inside it.
                Me._tabItems.Add(New LazyTabItemViewModel("Preview", Function()
                                                                         Dim vm As New Explorer.Textures.MipmapsViewModel(texture, Me._externalStorageResolver, False)
                                                                         vm.Initialize()

                                                                         Return vm
                                                                     End Function))


                ' Within each branch, the properties tab is added only when there is at least one
                ' property.
                AddPropertiesTab()
                Me._canImport = True

            Else If Me._objectAdapter.ExportObject.ClassName = UConstants.StaticMesh AndAlso
                    Me._package.Profile.Mesh.StaticMesh.IsSupported AndAlso
                    Me._objectAdapter.Id <> UConstants.DefaultStaticMeshGroupPath Then
                Dim staticMesh = CType(Me._objectAdapter, IStaticMeshAdapter)
                Me._tabItems.Add(New LazyTabItemViewModel("Preview", Function() New Explorer.Meshes.LODsViewModel(staticMesh, Me._externalStorageResolver, Me._gameComponent)))
                AddPropertiesTab()
                ' The materials view model is built now and registered as object data, so its
                ' dirty state and size changes count even when no materials tab is shown.
                Dim vm = New Explorer.Packages.Objects.Meshes.MaterialsViewModel(staticMesh, Me._package, Me._dialogService)
                AddObjectData(vm)
                Dim materialCount = staticMesh.GetUniqueMaterialReferences().Count()
                ' The count is taken once. It names the tab and decides whether the tab is added.
                AddTab(New LazyTabItemViewModel($"{materialCount} Materials", Function() vm), Function() materialCount > 0)
                AddTab(New LazyTabItemViewModel("UV Maps", Function() New Explorer.Meshes.UVs.MainViewModel(staticMesh)), Function() materialCount > 0)

                Me._canImport = True

            Else If UConstants.SkeletalMeshClasses.Contains(Me._objectAdapter.ExportObject.ClassName) AndAlso
                    Me._package.Profile.Mesh.SkeletalMesh.IsSupported AndAlso
                    Not UConstants.DefaultSkeletalMeshGroupPaths.Contains(Me._objectAdapter.Id) Then

                Dim skeletalMesh = CType(Me._objectAdapter, ISkeletalMeshAdapter)
                Me._tabItems.Add(New LazyTabItemViewModel("Preview", Function() New Explorer.Meshes.LODsViewModel(skeletalMesh, Me._externalStorageResolver, Me._gameComponent)))
                AddPropertiesTab()

                Dim vm = New Explorer.Packages.Objects.Meshes.MaterialsViewModel(skeletalMesh, Me._package, Me._dialogService)
                AddObjectData(vm)
                Dim materialCount = skeletalMesh.GetUniqueMaterialReferences().Count()
                AddTab(New LazyTabItemViewModel($"{materialCount} Materials", Function() vm), Function() materialCount > 0)
                AddTab(New LazyTabItemViewModel("UV Maps", Function() New Explorer.Meshes.UVs.MainViewModel(skeletalMesh)), Function() materialCount > 0)
                ' The count is the skeleton bone names plus one when the mesh has its own bone
                ' name. For example, 30 names and a bone name give "31 Bones".
                Dim boneCount = skeletalMesh.GetSkeletonBoneNames().Count() + If(skeletalMesh.GetBoneName() Is Nothing, 0, 1)
                AddTab(New LazyTabItemViewModel($"{boneCount} Bones", Function() New Explorer.Meshes.BonesViewModel(skeletalMesh)), Function() boneCount > 0)

                ' Registered as object data like the materials view model. Its tab is added with
                ' no condition.
                Dim meshDataVm = New Explorer.Packages.Objects.Meshes.SkeletalMeshDataViewModel(skeletalMesh)
                AddObjectData(meshDataVm)
                Me._tabItems.Add(New LazyTabItemViewModel("Mesh data", Function() meshDataVm))

                Me._canImport = True

            Else If Me._objectAdapter.ExportObject.ClassName = UConstants.Material AndAlso
                    Me._package.Profile.Material.IsSupported AndAlso
                Me._objectAdapter.Id <> UConstants.DefaultMaterialGroupPath Then
                Dim material = CType(Me._objectAdapter, IMaterialAdapter)
                AddPropertiesTab()
                ' Each material tab is added only when its count is above zero.
                Dim expressionCount = material.GetObjectReferenceMap.Count()
                AddTab(New LazyTabItemViewModel($"{expressionCount} Expressions", Function() New Explorer.Materials.ObjectReferencesViewModel(material)), Function() expressionCount > 0)
                Dim textureCount = material.GetTextureReferences.Count()
                AddTab(New LazyTabItemViewModel($"{textureCount} Textures", Function() New Explorer.Materials.TexturesViewModel(material)), Function() textureCount > 0)

                Me._canImport = True

            Else If Me._objectAdapter.ExportObject.ClassName = UConstants.MaterialInstanceConstant AndAlso
                Me._package.Profile.MaterialInstanceConstant.IsSupported AndAlso
                Me._objectAdapter.Id <> UConstants.DefaultMaterialInstanceConstantGroupPath Then
                Dim mic = CType(Me._objectAdapter, IMaterialInstanceConstantAdapter)
                AddPropertiesTab()
                Dim textureCount = mic.GetTextureReferences.Count()
                AddTab(New LazyTabItemViewModel($"{textureCount} Textures", Function() New Explorer.MaterialInstanceConstants.TexturesViewModel(mic)), Function() textureCount > 0)
                Dim nameCount = mic.GetNameAdapters().Count()
                AddTab(New LazyTabItemViewModel($"{nameCount} Names", Function() New Explorer.MaterialInstanceConstants.NamesViewModel(mic)), Function() nameCount > 0)

                Me._canImport = True

            Else
                ' For any other class, or a supported class whose profile does not support it,
                ' only properties are shown. Import runs without a warning only when there is no
                ' serialized property data.
                AddPropertiesTab()
                Me._canImport = Me._properties.SerializedDataSize = 0
            End If

        Catch e As Exception
            Me.ErrorMessage = e.Message
            Me._properties.HasError = True
            Me._canImport = False
        End Try

        ' Development mode adds a tab for unsupported data when some exists and always reports
        ' tabs. Otherwise tabs are reported only when there are at least two.
        If Workspace.Mode = Explorer.Utils.Mode.Development Then
            AddTab(New LazyTabItemViewModel($"Unsupported data ({Me.ExtraDataSize}B)", Function() New ExtraDataViewModel(Me._objectAdapter)), Function() Me.ExtraDataSize > 0)
            Me._HasTabs = True
        Else
            Me._HasTabs = (Me._tabItems.Count > 1)
        End If

        ' Cleared on every rebuild, so callers that import or patch set _isImported again after
        ' Reload.
        Me._isImported = False
        Me.UpdateSizeDiff()

        OnPropertyChanged(NameOf(HasTabs))
        OnPropertyChanged(NameOf(Content))
        OnPropertyChanged(NameOf(TabItems))
        ' Autoselect first available tab
        Me.SelectedTabItem = Me._tabItems.FirstOrDefault
    End Sub

    ''' <summary>
    ''' The tab title carries the property count, for example "12 Properties".
    ''' </summary>
    Private Sub AddPropertiesTab()
        AddTab(New LazyTabItemViewModel($"{Me._properties.Properties.Count} Properties", Function() Me._properties),
                            Function() Me._properties.Properties.Count > 0)
    End Sub

    ''' <summary>
    ''' The condition is evaluated at once, while the tab list is being built, not when the tab is
    ''' shown.
    ''' </summary>
    Private Sub AddTab(vm As LazyTabItemViewModel, condition As Func(Of Boolean))
        If condition.Invoke Then
            Me._tabItems.Add(vm)
        End If
    End Sub

    ''' <summary>
    ''' Registered children feed SizeDiff, UpdateIsDirty and Save. DisposeTabs removes the handler.
    ''' </summary>
    Private Sub AddObjectData(vm As EditableObjectDataCollectionViewModelBase)
        Me._objectData.Add(vm)
        AddHandler vm.PropertyChanged, AddressOf Me.OnObjectDataPropertyChanged
    End Sub

    ''' <summary>
    ''' Unsubscribes from the properties and object data view models and disposes every tab. The
    ''' properties view model keeps its reference until Reload replaces it.
    ''' </summary>
    Private Sub DisposeTabs()
        If Not Me._properties Is Nothing Then
            RemoveHandler Me._properties.PropertyChanged, AddressOf Me.OnPropertiesPropertyChanged
        End If

        If Not Me._objectData Is Nothing Then
            For Each x In Me._objectData
                RemoveHandler x.PropertyChanged, AddressOf Me.OnObjectDataPropertyChanged
            Next
            Me._objectData = Nothing
        End If

        If Not Me._tabItems Is Nothing Then
            Me._tabItems.ForEach(Sub(x) x.Dispose())
            Me._tabItems = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Forwards a child's dirty change into the object's dirty state and a child's size change into
    ''' a SizeDiff notification.
    ''' </summary>
    Private Sub OnObjectDataPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(EditableObjectDataCollectionViewModelBase.IsDirty)
                Me.UpdateIsDirty()

            Case NameOf(EditableObjectDataCollectionViewModelBase.SizeDiff)
                OnPropertyChanged(NameOf(SizeDiff))
        End Select
    End Sub

    Private Sub OnPropertiesPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(Properties.MainViewModel.IsDirty)
                Me.UpdateIsDirty()

            Case NameOf(Properties.MainViewModel.SizeDiff)
                OnPropertyChanged(NameOf(SizeDiff))
        End Select
    End Sub


    Private Function ImportCommandExecuteCanExecute() As Boolean
        ' Replacing data is blocked for objects that failed to load, but ImportCopy stays
        ' available for them.
        Return Not Busyness.IsBusy AndAlso Not Me.HasError
    End Function

    Private Function ImportCopyCommandExecuteCanExecute() As Boolean
        Return Not Busyness.IsBusy
    End Function

    Private Enum ImportResult
        Canceled 'No import was done because the user canceled the dialog or aborted an operation
        Imported 'Values were imported
        [error]
    End Enum

    ''' <summary>
    ''' Reads the file on a worker thread, then runs up to two checks. A class mismatch asks first,
    ''' and the version and platform check asks only if the first was accepted. A No at either
    ''' returns Nothing.
    ''' </summary>
    Private Async Function LoadImportFile(fileName As String) As Task(Of ObjectBinaryDataExport)
        Busyness.SetBusyness($"Importing {Me._className} data...")

        Dim result As New ObjectBinaryDataExport(fileName)
        Await Task.Run(Sub() result.Read())

        Busyness.SetIdleness()

        Dim isValid = True

        'Sanity check #1: prevent importing from different object class
        If result.ObjectClassName <> Me._className Then
            isValid = (MessageBox.Show($"Object class is '{Me._className}'" & Environment.NewLine &
                             $"Imported file is from object class '{result.ObjectClassName}'" & Environment.NewLine &
                             "Different object classes have different object data structures. Importing this data will likely crash the game." & Environment.NewLine &
                             "Are you sure you want to import this data?", "Class name mismatch",
                             MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes)
        End If

        ' The file version, licensee version and platform of the package profile are compared with
        ' those stored in the file.
        Dim packageVersion = Me._package.Profile.Id.FileVersion
        Dim licenseeVersion = Me._package.Profile.Id.LicenseeVersion
        Dim platform = Me._package.Profile.Id.Platform

        ' Any one of the three differing counts as a mismatch.
        Dim fileMismatch = result.PackageVersion <> packageVersion OrElse
                           result.LicenseeVersion <> licenseeVersion OrElse
                           result.Platform <> platform

        If isValid AndAlso fileMismatch Then
            isValid = (MessageBox.Show($"Package version is v{packageVersion}.{licenseeVersion} ({platform})" & Environment.NewLine &
                             $"Imported file is from package version v{result.PackageVersion}.{result.LicenseeVersion} ({result.Platform})" & Environment.NewLine &
                             "Different package versions/platform may have different object data structures. Importing this data might crash the game." & Environment.NewLine &
                             "Are you sure you want to import this data?", "Package version or platform mismatch",
                             MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes)
        End If

        If isValid Then
            Return result
        End If

        Return Nothing
    End Function

    'Replace existing export data
    Private Async Function ImportCommandExecuteAsync() As Task
        Dim isImported = False
        Dim importFailed = False

        Try
            If Me.CanImport Then
                Dim result = ShowImportDialog()

                'Lets begin
                If result.Result Then
                    Dim data = Await LoadImportFile(result.FileName)
                    Dim isValid = Not data Is Nothing
                    Dim objName = result.ObjectName

                    If isValid Then
                        Dim importer As New ObjectImporter()

                        'This variable is just used to undo import in case of exception
                        'We cannot rely on the return value of FinalizeImport of track of finalization
                        Dim loadResult = Await importer.LoadBinaryDataExport(Me._objectAdapter, data, objName, Me._dialogService)
                        ' Set once loading has been attempted, so any later failure or exception
                        ' undoes the partial import below. A throw before this point leaves the
                        ' object untouched and skips the undo.
                        isImported = True

                        If loadResult Is Nothing Then
                            isValid = False
                            importFailed = True
                        End If

                        Dim remappings As ReferenceRemapper = Nothing

                        If isValid Then
                            remappings = Await importer.GetImportRemappings(Me._objectAdapter, data, objName, Me._dialogService)

                            If remappings Is Nothing Then
                                isValid = False
                                importFailed = True
                            End If
                        End If

                        If isValid Then
                            If Not Await importer.FinalizeImport(Me._objectAdapter, data, loadResult, remappings, objName, Me._dialogService) Then
                                importFailed = True
                            End If

                            ' The size is recalculated after finalizing, even when FinalizeImport
                            ' returned False, because the undo below runs only afterwards.
                            Me._dataSize = Me._objectAdapter.GetCalculatedLocalDataSize(Me._package.Profile)
                        End If
                    End If
                End If
            End If
        Catch e As Exception
            MessageBox.Show(e.Message &
                            Environment.NewLine &
                            e.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            importFailed = True
        Finally
            Busyness.SetIdleness()
        End Try

        ' A failed import clears the flag and runs the undo command. For a new object that undo
        ' removes the object rather than rereading it. A successful import rebuilds the tabs, then
        ' sets the flag, because Reload clears it.
        If isImported Then
            'Import failed
            If importFailed Then
                Me._isImported = False

                'Undo changes
                Await Me.UndoCommandExecuteAsync()
            Else
                Reload()
                'Import went well
                Me._isImported = True
                Me.IsDirty = True
            End If
        End If
    End Function

    'Add export data
    Private Async Function ImportCopyCommandExecuteAsync() As Task
        Try
            Dim result = ShowImportDialog()

            'Lets begin
            If result.Result Then
                Dim data = Await LoadImportFile(result.FileName)
                Dim isValid = Not data Is Nothing
                Dim objName = result.ObjectName

                If isValid Then
                    'Create new export non-yet-added to package
                    Dim newExport = _package.CreateObjectExportEntry(Me._objectExport.Value.Clone(Me._package))
                    Dim newObject = Me._package.CreateObjectAdapter(newExport)
                    ' Marked new so its own view model starts dirty and offers undo as removal.
                    newObject.IsNew = True

                    Dim importer As New ObjectImporter()

                    'This variable is just used to undo import in case of exception
                    'We cannot rely on the return value of FinalizeImport of track of finalization
                    Dim loadResult = Await importer.LoadBinaryDataExport(newObject, data, objName, Me._dialogService)
                    Dim remappings As ReferenceRemapper = Nothing

                    ' Remapping is attempted only after a successful load, and finalizing only
                    ' when both earlier results exist.
                    If Not loadResult Is Nothing Then
                        remappings = Await importer.GetImportRemappings(newObject, data, objName, Me._dialogService)

                        If remappings Is Nothing Then isValid = False
                    Else
                        isValid = False
                    End If

                    If Not loadResult Is Nothing AndAlso Not remappings Is Nothing Then
                        If Not Await importer.FinalizeImport(newObject, data, loadResult, remappings, objName, Me._dialogService) Then
                            isValid = False
                        End If
                    End If

                    If isValid Then
                        ' The export is registered before the object in its object manager, the
                        ' same pair that DeleteNew removes.
                        Me._dialogService.ObjectExportManager.AddExport(newExport)
                        Me._dialogService.ObjectManager.AddObject(newObject)
                    End If
                End If
            End If
        Catch e As Exception
            MessageBox.Show(e.Message &
                            Environment.NewLine &
                            e.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
        End Try
    End Function
End Class
End Namespace
