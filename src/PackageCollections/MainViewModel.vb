Imports System.IO
Imports System.Windows.Input
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports UPK.Explorer.Services
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GamePatches
Imports UPK.Utils.GameProfiles

Namespace PackageCollections
    ''' <summary>
    ''' The Edit package(s) tab: the packages, each with its object tree and import table; saves
    ''' the edited packages, and saves their edits as a game patch or loads one.
    ''' </summary>
    Public Class MainViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' The same extension sets the save dialog's default and filter and the load dialog's
        ''' filter.
        ''' </summary>
        Private Const GamePatchExtension As String = ".upkpatch"
        Private ReadOnly _packages As PackageViewModel()
        Private ReadOnly _gameComponent As IGameComponent
        Private _selectedPackage As PackageViewModel

        Public Sub New(packages As IEnumerable(Of IPackageAdapter), gameComponent As IGameComponent, externalStorageResolver As IExternalStorageResolver, isSinglePackage As Boolean, dialogDisplayer As IDialogDisplayer)
            If packages Is Nothing Then Throw New ArgumentNullException(NameOf(packages))

            _gameComponent = gameComponent
            ' Every package view model shares the same game component, resolver, single-package
            ' flag and dialog displayer.
            _packages = packages.Select(Function(x) New PackageViewModel(x, gameComponent, externalStorageResolver, isSinglePackage, dialogDisplayer)).ToArray()
            ' The first package starts selected; with no packages the selection is Nothing.
            _selectedPackage = _packages.FirstOrDefault()
            ' Saving, either to the packages or to a patch, needs at least one dirty package.
            ' Loading a patch needs only the busy state to be clear.
            SaveCommand = New RelayCommand(AddressOf SaveCommandExecute, Function() Not Busyness.IsBusy AndAlso _packages.Any(Function(x) x.IsDirty))
            SaveGamePatchCommand = New RelayCommand(AddressOf SaveGamePatchCommandExecute, Function() Not Busyness.IsBusy AndAlso _packages.Any(Function(x) x.IsDirty))
            LoadGamePatchCommand = New RelayCommand(AddressOf LoadGamePatchCommandExecute, Function() Not Busyness.IsBusy)
        End Sub

        Public ReadOnly Property Packages As IEnumerable(Of PackageViewModel)
            Get
                Return _packages
            End Get
        End Property

        Public Property SelectedPackage As PackageViewModel
            Get
                Return _selectedPackage
            End Get
            Set(value As PackageViewModel)
                If Not ReferenceEquals(value, _selectedPackage) Then
                    _selectedPackage = value
                    OnPropertyChanged(NameOf(SelectedPackage))
                End If
            End Set
        End Property

        Public ReadOnly Property SaveCommand As ICommand
        Public ReadOnly Property SaveGamePatchCommand As ICommand
        Public ReadOnly Property LoadGamePatchCommand As ICommand

        ''' <summary>Writes each edited package to its file.</summary>
        Public Sub Save()
            For Each package In _packages
                package.Save()
            Next
        End Sub

        ''' <summary>Writes the edits of the edited packages, as they are now, to a game patch file.</summary>
        Public Sub SaveGamePatch(file As FileInfo)
            Dim patch As New GamePatch()
            ' Packages whose GetPackagePatchEntry returns Nothing add no entry to the patch.
            patch.Entries.AddRange(_packages.Select(Function(x) x.GetPackagePatchEntry()).Where(Function(x) x IsNot Nothing))
            patch.Write(file)
        End Sub

        ''' <summary>Loads each entry of a game patch file into the package of its name.</summary>
        Public Sub LoadGamePatch(file As FileInfo)
            For Each entry In GamePatch.Read(file).Entries
                ' Names are matched ignoring case, and the first match wins.
                Dim package = _packages.FirstOrDefault(Function(x) String.Equals(x.Name, entry.PackageName, StringComparison.OrdinalIgnoreCase))
                ' Entries are applied in file order, so when this throws, the entries before it
                ' stay loaded into their packages.
                If package Is Nothing Then Throw New InvalidOperationException($"The patch is for {entry.PackageName}, which is not open.")
                package.LoadGamePatch(entry)
            Next
        End Sub

        Protected Overrides Sub OnDispose()
            For Each package In _packages
                package.Dispose()
            Next
            MyBase.OnDispose()
        End Sub

        Private ReadOnly Property Busyness As IBusynessService
            Get
                ' Looked up on each read, like the busyness service in GameContentViewModel.
                Return ServiceLocator.Instance.GetService(Of IBusynessService)()
            End Get
        End Property

        Private Sub SaveCommandExecute()
            Run("Saving packages...", AddressOf Save)
        End Sub

        Private Sub SaveGamePatchCommandExecute()
            Dim folder = Workspace.GetExportPackageFolderPath(_gameComponent)
            ' CreateDirectory does nothing if the folder already exists. It ensures the save
            ' dialog can start in the export folder.
            Directory.CreateDirectory(folder)
            Dim dialog As New CommonSaveFileDialog() With {.Title = "Save game patch", .InitialDirectory = folder, .DefaultExtension = GamePatchExtension}
            dialog.Filters.Add(New CommonFileDialogFilter("Game patch", GamePatchExtension))
            ' The write runs synchronously on the calling thread, inside Run.
            If dialog.ShowDialog() = CommonFileDialogResult.Ok Then Run("Saving game patch...", Sub() SaveGamePatch(New FileInfo(dialog.FileName)))
        End Sub

        Private Sub LoadGamePatchCommandExecute()
            Dim dialog As New Microsoft.Win32.OpenFileDialog() With {
                .Title = "Load game patch",
                .InitialDirectory = Workspace.GetExportPackageFolderPath(_gameComponent),
                .Filter = $"Game patch (*{GamePatchExtension})|*{GamePatchExtension}|All files (*.*)|*.*"
            }
            ' ShowDialog returns a nullable Boolean; only True, not False or Nothing, goes on to
            ' load the patch.
            If dialog.ShowDialog() = True Then Run("Loading game patch...", Sub() LoadGamePatch(New FileInfo(dialog.FileName)))
        End Sub

        ''' <summary>Runs an action with the busy bar; an error is shown in a message box.</summary>
        Private Sub Run(message As String, action As Action)
            ' The busy state is set before the action runs. Because Catch runs before Finally, the
            ' error box is shown while the state is still busy, and Finally clears it in every
            ' case.
            Busyness.SetBusyness(message)
            Try
                action()
            Catch ex As Exception
                System.Windows.MessageBox.Show(ex.Message, "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            Finally
                Busyness.SetIdleness()
            End Try
        End Sub
    End Class
End Namespace
