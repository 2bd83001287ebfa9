Imports System.Threading.Tasks
Imports UPK.Explorer.Dialogs
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Services
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace TextureCollections
    ''' <summary>
    ''' The "Extract textures" tab: a row per texture definition of the repository, with a search
    ''' on the id and filters by type, pixel format and storage; the selected texture's mips; the
    ''' export of the selected texture or of every listed one to DDS files in the workspace.
    ''' </summary>
    Public Class MainViewModel
        Inherits FilteredCollectionViewModelBase(Of TextureSummaryViewModel, Textures.MipmapsViewModel)

        Private ReadOnly _gameComponent As IGameComponent
        Private ReadOnly _textureRepository As ITextureRepository
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _dialogDisplayer As IDialogDisplayer
        ''' <summary>
        ''' Starts empty so that OnDispose's loop has nothing to dispose if Initialize never ran.
        ''' </summary>
        Private _textures As TextureSummaryViewModel() = {}

        Public Sub New(gameComponent As IGameComponent, textureRepository As ITextureRepository, externalStorageResolver As IExternalStorageResolver, dialogDisplayer As IDialogDisplayer)
            If gameComponent Is Nothing Then Throw New ArgumentNullException(NameOf(gameComponent))
            If textureRepository Is Nothing Then Throw New ArgumentNullException(NameOf(textureRepository))
            If externalStorageResolver Is Nothing Then Throw New ArgumentNullException(NameOf(externalStorageResolver))
            If dialogDisplayer Is Nothing Then Throw New ArgumentNullException(NameOf(dialogDisplayer))

            _gameComponent = gameComponent
            _textureRepository = textureRepository
            _externalStorageResolver = externalStorageResolver
            _dialogDisplayer = dialogDisplayer
            ' Wraps the selected row in a one-element array; besides this condition,
            ' AsyncRelayCommand itself refuses to run while a previous run is in progress.
            ExportCommand = New AsyncRelayCommand(Function() ExportAsync({SelectedItem}),
                                                  Function() Not Busyness.IsBusy AndAlso SelectedItem IsNot Nothing AndAlso SelectedItem.CanExport)
            ' The exportable rows are copied to an array when the command runs, so filter changes
            ' during the export do not change what is exported.
            ExportAllCommand = New AsyncRelayCommand(Function() ExportAsync(Items.Where(Function(x) x.CanExport).ToArray()),
                                                     Function() Not Busyness.IsBusy AndAlso Items.Any(Function(x) x.CanExport))
        End Sub

        Public ReadOnly Property ExportCommand As AsyncRelayCommand
        ''' <summary>Exports every listed texture that can be exported.</summary>
        Public ReadOnly Property ExportAllCommand As AsyncRelayCommand
        Public ReadOnly Property TypeFilter As FilterCollectionViewModel
        Public ReadOnly Property PixelFormatFilter As FilterCollectionViewModel
        Public ReadOnly Property StorageFilter As FilterCollectionViewModel

        ''' <summary>
        ''' Looked up from the locator on every access.
        ''' </summary>
        Private ReadOnly Property Busyness As IBusynessService
            Get
                Return ServiceLocator.Instance.GetService(Of IBusynessService)
            End Get
        End Property

        Private ReadOnly Property Filters As FilterCollectionViewModel()
            Get
                ' A new array on each call; its entries are Nothing until Initialize has created
                ' the panels.
                Return {TypeFilter, PixelFormatFilter, StorageFilter}
            End Get
        End Property

        Public Overrides Sub Initialize()
            ' One row per definition of each identified texture, sorted by id ignoring case: ids
            ' "b", "A", "c" are listed "A", "b", "c".
            _textures = _textureRepository.IdentifiedTextures.SelectMany(Function(x) x.Definitions).
                Select(Function(x) New TextureSummaryViewModel(x, _gameComponent)).
                OrderBy(Function(x) x.Id, StringComparer.OrdinalIgnoreCase).ToArray()
            ' The panels are built from every texture, so each filter's Count covers the whole
            ' repository, not just the search.
            _TypeFilter = FilterCollectionViewModel.CreateTypeFilter(_gameComponent, _textures)
            _PixelFormatFilter = FilterCollectionViewModel.CreatePixelFormatFilter(_gameComponent, _textures)
            _StorageFilter = FilterCollectionViewModel.CreateStorageFilter(_gameComponent, _textures)
            For Each panel In Filters
                ' A panel's Updated event re-runs the filtering through UpdateFilter.
                AddHandler panel.Updated, AddressOf OnFilterUpdated
            Next
            ' Items are loaded only after the panels exist, so the first load is already filtered
            ' by them.
            LoadItems(_textures)
        End Sub

        Protected Overrides Function IsFiltered(item As TextureSummaryViewModel, searchFilter As String) As Boolean
            ' A case-insensitive substring match: "diff" matches "T_Diffuse"; an empty search
            ' matches every id, since IndexOf of "" is 0.
            Return item.Id.IndexOf(searchFilter, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' The filters count the textures that pass the search; a texture is listed when each of
        ''' the three filter panels lets it pass.
        ''' </summary>
        Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of TextureSummaryViewModel)) As IEnumerable(Of TextureSummaryViewModel)
            ' Before Initialize the panels are Nothing, and items pass through unfiltered.
            If items Is Nothing OrElse TypeFilter Is Nothing Then Return items
            ' The sequence is enumerated once, so every panel counts the same searched textures.
            Dim searched = items.ToArray()
            Dim panels = Filters
            For Each panel In panels
                panel.UpdateFilteredCount(searched)
            Next
            ' Where is deferred: the check boxes are read when the caller enumerates the result,
            ' not when this line runs.
            Return searched.Where(Function(x) panels.All(Function(panel) panel.IsFiltered(x)))
        End Function

        Protected Overrides Function CreateDetail(item As TextureSummaryViewModel) As Textures.MipmapsViewModel
            ' True shows each mip's checksum; Initialize has to be called because the constructor
            ' reads no mips.
            Dim detail As New Textures.MipmapsViewModel(item.Definition.Reference.Texture, _externalStorageResolver, True)
            detail.Initialize()
            Return detail
        End Function

        ''' <summary>
        ''' Exports the textures one after the other off the UI thread until the user cancels; those
        ''' that fail or whose image data cannot be read are listed in an error report.
        ''' </summary>
        Private Async Function ExportAsync(textures As IList(Of TextureSummaryViewModel)) As Task
            Dim errors As New Dictionary(Of String, String)
            Busyness.SetBusyness("Exporting textures...", textures.Count)
            Try
                For i = 0 To textures.Count - 1
                    ' Cancelling is checked before each texture, so a texture already exporting
                    ' finishes; textures not reached are not reported as errors.
                    If Busyness.IsCancelling Then Exit For
                    Dim texture = textures(i)
                    Try
                        ' The export runs on the thread pool; after the Await the loop resumes on
                        ' the caller's context to update progress.
                        Await Task.Run(Sub() texture.ExportDDS(_externalStorageResolver))
                        ' An export that returns without throwing but leaves IsExported False
                        ' still counts as a failure.
                        If Not texture.Exporter.IsExported Then errors(texture.Id) = "The image data could not be read."
                    Catch ex As Exception
                        ' Errors are keyed by id, so two definitions sharing an id report one
                        ' message, the later one.
                        errors(texture.Id) = ex.Message
                    End Try
                    Busyness.SetProgress(i + 1)
                Next
            Finally
                ' In Finally, the bar goes back to idle even when the loop is left by cancelling
                ' or by an exception, and before any report opens.
                Busyness.SetIdleness()
            End Try

            If errors.Any() Then
                ' With 2 failures the title reads "2 texture(s) not exported".
                Await _dialogDisplayer.ShowDialogAsync(New ErrorReportViewModel($"{errors.Count} texture(s) not exported", "Texture", "Error", errors))
            End If
        End Function

        Private Sub OnFilterUpdated(sender As Object, e As EventArgs)
            UpdateFilter()
        End Sub

        Protected Overrides Sub OnDispose()
            ' Skips the Nothing entries left when Initialize never ran.
            For Each panel In Filters.Where(Function(x) x IsNot Nothing)
                ' The handler is detached before disposal, so a disposed panel can no longer
                ' trigger UpdateFilter.
                RemoveHandler panel.Updated, AddressOf OnFilterUpdated
                panel.Dispose()
            Next
            For Each texture In _textures
                texture.Dispose()
            Next
            ' Emptied so that a second call disposes nothing twice.
            _textures = {}
            MyBase.OnDispose()
        End Sub

    End Class
End Namespace
