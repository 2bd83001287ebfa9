Imports System.IO
Imports System.Threading.Tasks
Imports UPK.Explorer.Dialogs
Imports UPK.Explorer.Reports
Imports UPK.Explorer.Services
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.GameProfiles

''' <summary>
''' The main window's commands: each asks for its input in dialogs, then opens its result in a
''' dialog of its own.
''' </summary>
Public Class GameContentViewModel
    Inherits ViewModelBase

    Private ReadOnly _dialogDisplayer As IDialogDisplayer

    Public Sub New(dialogDisplayer As IDialogDisplayer)
        If dialogDisplayer Is Nothing Then Throw New ArgumentNullException(NameOf(dialogDisplayer))

        _dialogDisplayer = dialogDisplayer
        ScanPackagesCommand = New AsyncRelayCommand(AddressOf ScanPackagesCommandExecuteAsync, Function() Not Busyness.IsBusy)
    End Sub

    Public ReadOnly Property ScanPackagesCommand As AsyncRelayCommand

    Private ReadOnly Property Busyness As IBusynessService
        Get
            Return ServiceLocator.Instance.GetService(Of IBusynessService)
        End Get
    End Property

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

        Await _dialogDisplayer.ShowDialogAsync(New ErrorReportViewModel(
            $"Scan of {folder.FullName}", "File", "Result",
            results.Select(Function(x) New KeyValuePair(Of String, String)(x.RelativePath, $"{x.Status}: {x.Message}"))))
    End Function

    ''' <summary>
    ''' Scans every .upk file under the folder, one after the other off the UI thread, until the
    ''' user cancels.
    ''' </summary>
    Public Async Function ScanPackagesAsync(folder As DirectoryInfo, scanType As ScanPackageType, platform As Platforms) As Task(Of IList(Of PackageScanResult))
        Dim files = folder.GetFiles("*.upk", SearchOption.AllDirectories).OrderBy(Function(x) x.FullName).ToArray()
        Dim results As New List(Of PackageScanResult)

        Busyness.SetBusyness("Scanning packages...", files.Length)
        Try
            For Each file In files
                If Busyness.IsCancelling Then Exit For
                results.Add(Await Task.Run(Function() DebugPackages.ScanPackage(folder, file, scanType, platform)))
                Busyness.SetProgress(results.Count)
            Next
        Finally
            Busyness.SetIdleness()
        End Try

        Return results
    End Function

    Private Shared Function PickFolder(description As String) As DirectoryInfo
        Using dialog As New System.Windows.Forms.FolderBrowserDialog With {.Description = description}
            If dialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return Nothing
            Return New DirectoryInfo(dialog.SelectedPath)
        End Using
    End Function

End Class
