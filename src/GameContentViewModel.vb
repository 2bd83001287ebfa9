Imports System.IO
Imports System.Threading.Tasks
Imports UPK.Explorer.Dialogs
Imports UPK.Explorer.Reports
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Services
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages

''' <summary>
''' The main window's commands: each asks for its input in dialogs, then opens its result in a
''' dialog of its own.
''' </summary>
Public Class GameContentViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' The displayer through which every dialog of these commands is shown. It is also handed to
    ''' each ContentViewModel made here, so the dialogs opened from there go through the same
    ''' displayer.
    ''' </summary>
    Private ReadOnly _dialogDisplayer As IDialogDisplayer

    Public Sub New(dialogDisplayer As IDialogDisplayer)
        If dialogDisplayer Is Nothing Then Throw New ArgumentNullException(NameOf(dialogDisplayer))

        _dialogDisplayer = dialogDisplayer
        ' All three commands can run only while no long operation holds the busy state. The
        ' condition reads Busyness again on each check, so it follows whichever service the
        ' locator returns at that moment.
        OpenGameFolderCommand = New AsyncRelayCommand(AddressOf OpenGameFolderCommandExecuteAsync, Function() Not Busyness.IsBusy)
        OpenPackageCommand = New AsyncRelayCommand(AddressOf OpenPackageCommandExecuteAsync, Function() Not Busyness.IsBusy)
        ScanPackagesCommand = New AsyncRelayCommand(AddressOf ScanPackagesCommandExecuteAsync, Function() Not Busyness.IsBusy)
    End Sub

    Public ReadOnly Property OpenGameFolderCommand As AsyncRelayCommand
    Public ReadOnly Property OpenPackageCommand As AsyncRelayCommand
    Public ReadOnly Property ScanPackagesCommand As AsyncRelayCommand

    Private ReadOnly Property Busyness As IBusynessService
        Get
            ' The service is looked up on every read rather than kept in a field. MainWindow
            ' creates its ProgressViewModel before this view model, and the look-up does not
            ' happen during construction.
            Return ServiceLocator.Instance.GetService(Of IBusynessService)
        End Get
    End Property

    ''' <summary>
    ''' Folder, game, game component and duplicate-id check are asked in turn; cancelling any of
    ''' them ends the command.
    ''' </summary>
    Private Async Function OpenGameFolderCommandExecuteAsync() As Task
        Dim folder = PickFolder("Folder of the game")
        If folder Is Nothing Then Return

        Dim games = UPK.Utils.GameProfiles.GetGames(Nothing, folder, True, Workspace.Mode = Mode.Development)
        ' The first dialog offers only the first component of each game, so it lists one entry per
        ' game. The chosen entry's Game then supplies every component for the second dialog.
        Dim gameDialog As New SelectGameComponentViewModel(games.Select(Function(x) x.Components(0)), True)
        Await _dialogDisplayer.ShowDialogAsync(gameDialog)
        If gameDialog.IsCancelled Then Return

        ' SelectedComponent is read with .Value, so this relies on the dialog having a selection
        ' whenever it was not cancelled.
        Dim componentDialog As New SelectGameComponentViewModel(gameDialog.SelectedComponent.Value.Game.Components, False)
        Await _dialogDisplayer.ShowDialogAsync(componentDialog)
        If componentDialog.IsCancelled Then Return

        Dim checkDialog As New SelectDuplicateIdCheckViewModel()
        Await _dialogDisplayer.ShowDialogAsync(checkDialog)
        If checkDialog.IsCancelled Then Return

        ' Using disposes the content view model as soon as its dialog has closed.
        Using content = Await OpenGameComponentAsync(componentDialog.SelectedComponent.Value, checkDialog.GetValue())
            Await _dialogDisplayer.ShowDialogAsync(content)
        End Using
    End Function

    ''' <summary>
    ''' Opens the component's packages into the content dialog.
    ''' </summary>
    Public Async Function OpenGameComponentAsync(gameComponent As IGameComponent, checkMode As DuplicateIdCheckMode) As Task(Of ContentViewModel)
        ' The same resolver goes to the texture repository and to the content dialog, so both
        ' resolve external storage for this component.
        Dim resolver As New ExternalStorageResolver(gameComponent)
        Dim opened = Await OpenPackagesAsync(gameComponent.GetPackageFiles(), gameComponent, resolver, gameComponent.Game.Platform, checkMode)
        Return New ContentViewModel(opened.Packages, resolver, gameComponent, opened.Repository, _dialogDisplayer)
    End Function

    ''' <summary>
    ''' The package's game is the one its profile gives; with none, the platform is asked.
    ''' </summary>
    Private Async Function OpenPackageCommandExecuteAsync() As Task
        Dim fileDialog As New Microsoft.Win32.OpenFileDialog With {.Filter = "Unreal packages (*.upk)|*.upk|All files (*.*)|*.*"}
        If fileDialog.ShowDialog() <> True Then Return
        Dim file As New FileInfo(fileDialog.FileName)

        ' First() takes the first game returned and throws if there is none. A game flagged
        ' IsUnknownGame has no usable platform, so the platform is asked for instead.
        Dim game = UPK.Utils.GameProfiles.GetGames(file, file.Directory, True, Workspace.Mode = Mode.Development).First()
        Dim platform = game.Platform
        If game.IsUnknownGame Then
            Dim platformDialog As New SelectPlatformViewModel()
            Await _dialogDisplayer.ShowDialogAsync(platformDialog)
            If platformDialog.IsCancelled Then Return
            platform = platformDialog.SelectedPlatform
        End If

        ' Using accepts Nothing, so an unreadable package shows no content dialog. Its error
        ' report has already been shown by OpenPackagesAsync.
        Using content = Await OpenSinglePackageAsync(file, game, platform)
            If content IsNot Nothing Then Await _dialogDisplayer.ShowDialogAsync(content)
        End Using
    End Function

    ''' <summary>
    ''' Opens the package, in the game component whose packages hold it (else the base game), into
    ''' the content dialog; Nothing when it cannot be read.
    ''' </summary>
    Public Async Function OpenSinglePackageAsync(file As FileInfo, game As IGame, platform As Platforms) As Task(Of ContentViewModel)
        ' Components are searched by full path, calling GetPackageFiles on each in turn until one
        ' lists the file. For example, a file listed by the second component opens in that
        ' component; a file listed by none opens in Components(0).
        Dim gameComponent = If(game.Components.FirstOrDefault(Function(x) x.GetPackageFiles().Any(Function(f) f.FullName = file.FullName)), game.Components(0))
        Dim resolver As New ExternalStorageResolver(gameComponent)
        ' No duplicate-id check is made when only one package is open.
        Dim opened = Await OpenPackagesAsync({file}, gameComponent, resolver, platform, DuplicateIdCheckMode.None)
        ' A count of 0 means the only file failed to open and has already been reported.
        If opened.Packages.Count = 0 Then Return Nothing
        Return New ContentViewModel(opened.Packages(0), resolver, gameComponent, opened.Repository, _dialogDisplayer)
    End Function

    ''' <summary>
    ''' Opens the packages and loads their texture repository off the UI thread; the packages that
    ''' cannot be read are left out and listed in an error report.
    ''' </summary>
    Private Async Function OpenPackagesAsync(files As IEnumerable(Of FileInfo), gameComponent As IGameComponent, resolver As IExternalStorageResolver,
                                             platform As Platforms, checkMode As DuplicateIdCheckMode) As Task(Of (Packages As IList(Of IPackageAdapter), Repository As ITextureRepository))
        Dim packages As New List(Of IPackageAdapter)
        ' The provider is given the same list that the loop below fills. This is why Load must run
        ' after that loop: only then does it see the opened packages.
        Dim provider As New TextureRepositoryProvider(packages, gameComponent, resolver, checkMode)
        ' Errors are keyed, so a second error under the same key replaces the first one rather
        ' than being added.
        Dim errors As New Dictionary(Of String, String)

        Busyness.SetBusyness("Opening packages...")
        Try
            ' Both lists are touched only inside this lambda until the Await completes, so no
            ' locking is needed between the worker and the UI thread.
            Await Task.Run(
                Sub()
                    For Each file In files
                        Try
                            packages.Add(OpenPackage(file, gameComponent, platform))
                        Catch ex As Exception
                            ' A file that throws is recorded and skipped, and the remaining files
                            ' are still opened.
                            errors(file.FullName) = ex.Message
                        End Try
                    Next
                    For Each item In provider.Load()
                        errors(item.Key) = item.Value
                    Next
                End Sub)
        Finally
            ' Finally clears the busy state even when Load throws. In that case the exception
            ' propagates and no error report is shown.
            Busyness.SetIdleness()
        End Try

        ' The report is shown only after the busy state has been cleared.
        If errors.Any() Then Await _dialogDisplayer.ShowDialogAsync(New ErrorReportViewModel($"{errors.Count} package(s) not read", "Package", "Error", errors))
        Return (packages, provider.TextureRepository)
    End Function

    Private Shared Function OpenPackage(file As FileInfo, gameComponent As IGameComponent, platform As Platforms) As IPackageAdapter
        Dim package = UPKPackage.GetPackage(file, gameComponent.PackageFolder)
        ' Reading the header here means a package that cannot be parsed throws inside
        ' OpenPackagesAsync's per-file Try, and so ends up in the error report.
        package.ReadHeader(platform, CompressionFlag.LZO)
        Return New PackageAdapter(package, UPK.Utils.GameProfiles.ObjectDescriptors, gameComponent.Game)
    End Function

    ''' <summary>
    ''' Folder, scan type and platform are asked in turn; cancelling any of them ends the command.
    ''' </summary>
    Private Async Function ScanPackagesCommandExecuteAsync() As Task
        Dim folder = PickFolder("Folder of the packages to scan")
        If folder Is Nothing Then Return

        Dim scanTypeDialog As New SelectScanTypeViewModel()
        Await _dialogDisplayer.ShowDialogAsync(scanTypeDialog)
        If scanTypeDialog.IsCancelled Then Return

        Dim platformDialog As New SelectPlatformViewModel()
        Await _dialogDisplayer.ShowDialogAsync(platformDialog)
        If platformDialog.IsCancelled Then Return

        Dim results = Await ScanPackagesAsync(folder, scanTypeDialog.GetValue(), platformDialog.SelectedPlatform)

        ' The report dialog is reused to list every scanned file with its status and message, not
        ' only the failures.
        Await _dialogDisplayer.ShowDialogAsync(New ErrorReportViewModel(
            $"Scan of {folder.FullName}", "File", "Result",
            results.Select(Function(x) New KeyValuePair(Of String, String)(x.RelativePath, $"{x.Status}: {x.Message}"))))
    End Function

    ''' <summary>
    ''' Scans every .upk file under the folder, one after the other off the UI thread, until the
    ''' user cancels.
    ''' </summary>
    Public Async Function ScanPackagesAsync(folder As DirectoryInfo, scanType As ScanPackageType, platform As Platforms) As Task(Of IList(Of PackageScanResult))
        ' Sorting by full path fixes the order of both the scan and its results. Files in
        ' subfolders are included.
        Dim files = folder.GetFiles("*.upk", SearchOption.AllDirectories).OrderBy(Function(x) x.FullName).ToArray()
        Dim results As New List(Of PackageScanResult)

        ' Passing the file count makes the progress determinate. For example, with 40 files the
        ' progress goes from 1 to 40. With no files the loop does not run and the result is empty.
        Busyness.SetBusyness("Scanning packages...", files.Length)
        Try
            For Each file In files
                ' Cancellation is checked only between files, so the file being scanned always
                ' finishes. The results then hold just the files scanned before the cancel.
                If Busyness.IsCancelling Then Exit For
                ' Each file is awaited on its own, so the UI thread can update the progress
                ' between files, and only one scan runs at a time.
                results.Add(Await Task.Run(Function() DebugPackages.ScanPackage(folder, file, scanType, platform)))
                ' results.Count equals the number of files done, so after the third file the
                ' progress is 3.
                Busyness.SetProgress(results.Count)
            Next
        Finally
            Busyness.SetIdleness()
        End Try

        Return results
    End Function

    Private Shared Function PickFolder(description As String) As DirectoryInfo
        Using dialog As New System.Windows.Forms.FolderBrowserDialog With {.Description = description}
            ' Nothing means the dialog was not confirmed with OK; both callers then end.
            If dialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return Nothing
            Return New DirectoryInfo(dialog.SelectedPath)
        End Using
    End Function

End Class
