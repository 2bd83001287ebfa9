' Matches replacement DDS textures found in the workspace against the textures of the given
' packages, then either packs them into a texture pack (TFC files plus a mapping file) or injects
' them into a copy of the first package. RefreshAsync runs first and rebuilds all shared state:
' _packages, _textureExports, _packageNames, the export directories and the listed items.
' ExportAsync and InjectAsync only read that state, and both clear _canExport, so their commands
' stay disabled until the next refresh. Each long operation runs on the thread pool while the
' busyness service reports progress and cancellation. Per-texture failures are gathered into
' dictionaries and shown in one report at the end.
Imports System.Windows
Imports System.Windows.Input
Imports UPK.Explorer.Dialogs
Imports UPK.Explorer.Services
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Adapters.Updaters
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images
Imports UPK.Utils.TexturePacks
Imports UPK.Utils.TexturePacks.TFCs

Namespace TexturePacks
''' <summary>
''' The base class lists DDSSummaryViewModel items and builds a DDSViewModel detail for an item
''' through CreateDetail.
''' </summary>
Public Class MainViewModel
	Inherits FilteredCollectionViewModelBase(Of DDSSummaryViewModel, DDSViewModel)

#Region "Fields"
	Private ReadOnly _dialogDisplayer As IDialogDisplayer
	''' <summary>
	''' Every package passed in, whereas _packages keeps only those with at least one matching
	''' workspace texture.
	''' </summary>
	Private ReadOnly _allPackages As IEnumerable(Of IPackageAdapter)
	Private ReadOnly _packages As List(Of IPackageAdapter) = New List(Of IPackageAdapter)
	Private ReadOnly _gameComponent As IGameComponent
	Private ReadOnly _repoProvider As ITextureRepositoryProvider
	Private ReadOnly _isSinglePackage As Boolean
	Private ReadOnly _closeAction As Action
	Private _packageNames As IEnumerable(Of String)
	''' <summary>
	''' Set by a refresh when any package matched a texture, and cleared after an export or
	''' injection.
	''' </summary>
	Private _canExport As Boolean
	Private _packageExportDirectory As System.IO.DirectoryInfo
	Private _texturePackExportDirectory As System.IO.DirectoryInfo
	''' <summary>
	''' Keyed by texture id; the first package in _allPackages that contains an id supplies its
	''' entry.
	''' </summary>
	Private _textureExports As New Dictionary(Of String, TextureExport)
#End Region

#Region "Constructors"
	Public Sub New(isSinglePackage As Boolean, packages As IEnumerable(Of IPackageAdapter), gameComponent As IGameComponent, repoProvider As ITextureRepositoryProvider, dialogDisplayer As IDialogDisplayer, closeAction As Action)
		If packages Is Nothing Then Throw New ArgumentNullException(NameOf(packages))
		If repoProvider Is Nothing Then Throw New ArgumentNullException(NameOf(repoProvider))
		If dialogDisplayer Is Nothing Then Throw New ArgumentNullException(NameOf(dialogDisplayer))
		_allPackages = packages
		_repoProvider = repoProvider
		_dialogDisplayer = dialogDisplayer
		_isSinglePackage = isSinglePackage
		_gameComponent = gameComponent
		_closeAction = closeAction
		' Initialize starts the first refresh, so export and inject stay disabled until it sets
		' _canExport.
		ExportTFCCommand = New AsyncRelayCommand(AddressOf ExportTFCCommandExecuteAsync, AddressOf ExportCommandCanExecute)
		RefreshCommand = New AsyncRelayCommand(AddressOf RefreshCommandExecuteAsync, AddressOf RefreshCommandCanExecute)
		InjectTexturesCommand = New AsyncRelayCommand(AddressOf InjectTexturesCommandExecuteAsync, AddressOf InjectTexturesCommandCanExecute)
	End Sub
#End Region

#Region "Properties"
	Public ReadOnly Property IsSinglePackage As Boolean
		Get
			Return _isSinglePackage
		End Get
	End Property

	Public ReadOnly Property PackageNames As IEnumerable(Of String)
		Get
			Return _packageNames
		End Get
	End Property

	Public ReadOnly Property PackageCount As Integer
		Get
			Return _packageNames.Count
		End Get
	End Property

	''' <summary>
	''' Resolved from the service locator on every access rather than cached in a field.
	''' </summary>
	Private ReadOnly Property Busyness As IBusynessService
		Get
			Return ServiceLocator.Instance.GetService(Of IBusynessService)()
		End Get
	End Property
#End Region

#Region "Commands"
	Public ReadOnly Property RefreshCommand As ICommand

	Private Function RefreshCommandCanExecute() As Boolean
		Return Not Busyness.IsBusy
	End Function

	Public ReadOnly Property ExportTFCCommand As ICommand

	Private Function ExportCommandCanExecute() As Boolean
		Return _canExport AndAlso Not Busyness.IsBusy
	End Function

	Private Sub ShowCreateCopyNotification(copyPath As String)
		' The dialog task is not awaited, so the caller continues at once; _closeAction is passed
		' on to the notification view model.
		_dialogDisplayer.ShowDialogAsync(New SaveCopyNotificationViewModel(copyPath, _closeAction))
	End Sub

	Public ReadOnly Property InjectTexturesCommand As ICommand

	Private Function InjectTexturesCommandCanExecute() As Boolean
		Return _canExport AndAlso Not Busyness.IsBusy
	End Function
#End Region

#Region "Methods"
	Public Overrides Sub Initialize()
		' Fire-and-forget: RefreshCommandExecuteAsync handles its own exceptions and busy state.
		RefreshCommandExecuteAsync()
	End Sub

	''' <summary>
	''' Holds what ExportAsync needs to pack one texture: the DDS file, the package texture and that
	''' package's folder.
	''' </summary>
	Private Class TextureExport
		Property Key As String
		Property DDSFileInfo As System.IO.FileInfo
		Property Texture As ITexture2DAdapter
		Property PackageFolder As IPackageFolder
	End Class

	Protected Overrides Function CreateDetail(item As DDSSummaryViewModel) As DDSViewModel
		Return New DDSViewModel(item.Key, item.TextureInfo)
	End Function

	Protected Overrides Function IsFiltered(item As DDSSummaryViewModel, searchFilter As String) As Boolean
		' The base class passes the filter in lower case, so only the key is lowercased.
		Return item.Key.ToLower().Contains(searchFilter)
	End Function

	Private Async Function RefreshCommandExecuteAsync() As Task
		Try
			Busyness.SetBusyness("Refreshing...")
			Await Task.Run(AddressOf RefreshAsync)
			SelectedItem = Items.FirstOrDefault
		Catch ex As Exception
			MessageBox.Show(ex.Message + Environment.NewLine + ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
		Finally
			' _canExport may have changed, so WPF is told to query CanExecute again on every
			' command.
			CommandManager.InvalidateRequerySuggested()
			Busyness.SetIdleness()
		End Try
	End Function

	Private Async Function RefreshAsync() As Task
		Try
			' Empties the list and all cached state first, so a failed refresh leaves nothing
			' stale to export.
			LoadItems(New DDSSummaryViewModel() {})
			Workspace.Clear()
			_packages.Clear()
			_textureExports.Clear()
			_packageNames = New String() {}
			OnPropertyChanged(NameOf(PackageNames))
			OnPropertyChanged(NameOf(PackageCount))
			' The repository is loaded only once; load errors are reported but the refresh still
			' goes on, and the busy message is set again after the dialog.
			If (Not _repoProvider.IsLoaded) Then
				Dim err As IDictionary(Of String, String) = _repoProvider.Load
				If (err.Any) Then
					Await _dialogDisplayer.ShowDialogAsync(New ErrorsViewModel($"{err.Count} package(s) with error", "Package", "Error", err))
				End If
				Busyness.SetBusyness("Refreshing...")
			End If
			' Maps texture id to the DDS file in the workspace that replaces it.
			Dim textureFiles As IDictionary(Of String, System.IO.FileInfo) = Workspace.GetImportTextures(_gameComponent, _repoProvider.TextureRepository)
			Dim importInfos As New Dictionary(Of String, TextureImportInfo)
			Dim importErrors As New Dictionary(Of String, String)
			Busyness.SetBusyness("Analyzing packages...", _allPackages.Count)
			For i = 0 To _allPackages.Count - 1
				Dim package = _allPackages(i)
				Dim added = False
				For Each textureId In package.GetTextures.Select(Function(x) x.Id).ToArray
					If (textureFiles.ContainsKey(textureId)) Then
						Try
							' For an id found in several packages, import info is built from the
							' first package only, but every such package is still added to
							' _packages.
							If (Not importInfos.ContainsKey(textureId)) Then
								Dim importInfo As New TextureImportInfo
								importInfo.DDSFileInfo = textureFiles(textureId)
								Dim ddsInfo As IDDSFile = DDSFile.StubFromFile(importInfo.DDSFileInfo, True)
								importInfo.DDSTextureInfo = ddsInfo
								Dim textureInfo = package.GetTextures.FirstOrDefault(Function(x) x.Id = textureId)
								importInfo.PackageTextureInfo = textureInfo.GetTextureInfo
								' Incompatibility is recorded as a message on the item rather than
								' thrown, so such textures are still listed and exported.
								importInfo.ImportErrorMessage = ddsInfo.GetImportErrorMessage(importInfo.PackageTextureInfo, package.Profile.Summary.HasBulkDataTable)
								importInfos.Add(textureId, importInfo)
							End If
						Catch ex As Exception
							' An exception keeps only the first message per id; the id gets no
							' import info, so it is not listed, though it still gets an export
							' entry below.
							If (Not importErrors.ContainsKey(textureId)) Then
								importErrors.Add(textureId, ex.Message)
							End If
						End Try
						If (Not added) Then
							_packages.Add(package)
							added = True
						End If
						If (Not _textureExports.ContainsKey(textureId)) Then
							Dim exportEntry As New TextureExport With {
								.Key = textureId,
								.DDSFileInfo = textureFiles(textureId),
								.PackageFolder = package.PackageFolder,
								.Texture = package.GetTextures.FirstOrDefault(Function(x) x.Id = textureId)
							}
							_textureExports.Add(textureId, exportEntry)
						End If
					End If
				Next
				Busyness.SetProgress(i + 1)
				' Cancelling stops the scan, but the matches found so far are still loaded and
				' exportable.
				If Busyness.IsCancelling Then Exit For
			Next
			Busyness.SetIdleness()
			If (importErrors.Any) Then
				Busyness.SetIdleness()
				Await _dialogDisplayer.ShowDialogAsync(New ErrorReportViewModel($"{importErrors.Count} textures could not be imported", "Texture", "Error", importErrors))
			End If
			_packageNames = _packages.Select(Function(x) x.FileInfo.Name).ToArray
			_canExport = _packages.Any
			_packageExportDirectory = New System.IO.DirectoryInfo(Workspace.GetExportPackageFolderPath(_gameComponent))
			_texturePackExportDirectory = New System.IO.DirectoryInfo(Workspace.GetExportTexturePackFolderPath(_gameComponent))
			' OrderBy(Not HasError) puts items with errors first, because False sorts before True,
			' and then sorts by key; for example, a failing "b" comes before a valid "a".
			LoadItems(importInfos.Select(Function(x) New DDSSummaryViewModel(x.Key, x.Value)).OrderBy(Function(x) Not x.HasError).ThenBy(Function(x) x.Key).ToArray)
			OnPropertyChanged(NameOf(PackageNames))
			OnPropertyChanged(NameOf(PackageCount))
		Catch ex As Exception
			MessageBox.Show(ex.Message + Environment.NewLine + ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
		Finally
			Busyness.SetIdleness()
		End Try
	End Function

	Private Async Function ExportTFCCommandExecuteAsync() As Task
		Try
			Await Task.Run(AddressOf ExportAsync)
		Catch ex As Exception
			MessageBox.Show(ex.Message + Environment.NewLine + ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
		Finally
			Busyness.SetIdleness()
		End Try
	End Function

	Private Async Function ExportAsync() As Task
		Dim textureErrors As New Dictionary(Of String, String)
		Try
			' Export steps run in a fixed order: game patch stub, removal of old mapping and TFC
			' files, packing each texture, then the mapping file.
			Busyness.SetBusyness("Writing game profile...")
			GamePatchFactory.CreateGamePatchStub(_texturePackExportDirectory, _gameComponent)
			Busyness.SetBusyness("Cleaning up texture pack folder...")
			' Removing earlier outputs keeps files from a previous export out of the new pack.
			For Each tpfFile In _texturePackExportDirectory.GetFiles().Where(Function(x) x.Extension = UConstants.TFCMappingExtension).ToArray
				tpfFile.Delete()
			Next
			For Each tfcFile In _texturePackExportDirectory.GetFiles.Where(Function(x) x.Extension = UConstants.TFCExtension).ToArray
				tfcFile.Delete()
			Next
			Dim textureEntries As New List(Of FTextureEntry)
			Busyness.SetBusyness("Packing textures...", _textureExports.Count)
			Dim collection = _textureExports.ToArray
			' One pair of factories is reused for every texture in the loop.
			Dim localFac As New LocalTFCFactory
			Dim externalFac As New ExternalTFCFactory
			For i As Integer = 0 To collection.Count - 1
				Dim item = collection(i)
				Try
					Dim texEx = item.Value
					Dim mapInfo = texEx.Texture.GetExportTextureEntry(texEx.DDSFileInfo, _texturePackExportDirectory, texEx.PackageFolder, MappingFile.CurrentVersion, _gameComponent.Game.EnableCustomTFCs, localFac, externalFac)
					textureEntries.Add(mapInfo)
				Catch ex As Exception
					' A failing texture is skipped and reported; the others are still packed.
					textureErrors.Add(item.Key, ex.Message)
				End Try
				Busyness.SetProgress(i + 1)
				If Busyness.IsCancelling Then Exit For
			Next
			' No mapping file is written on cancel or when every texture failed, and the old one
			' was already deleted above.
			If (Not Busyness.IsCancelling AndAlso textureEntries.Any) Then
				Busyness.SetBusyness("Writing mapping file...")
				Dim mapPath As String = System.IO.Path.Combine(_texturePackExportDirectory.FullName, $"{_gameComponent.TFCMappingFileName}{UConstants.TFCMappingExtension}")
				Dim wFile As New MappingFile(mapPath, textureEntries, MappingFile.CurrentVersion)
				wFile.Write()
			End If
			_canExport = False
			Busyness.SetIdleness()
			If (textureErrors.Any) Then
				' Reports failures against the total, for example "3/10 textures could not be
				' exported".
				Dim vm As New ErrorReportViewModel($"{textureErrors.Count}/{_textureExports.Count} textures could not be exported", "Texture", "Error", textureErrors)
				Await _dialogDisplayer.ShowDialogAsync(vm)
			End If
		Catch ex As Exception
			MessageBox.Show(ex.Message + Environment.NewLine + ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
		Finally
			Busyness.SetIdleness()
		End Try
	End Function

	Private Async Function InjectTexturesCommandExecuteAsync() As Task
		Try
			Await Task.Run(AddressOf InjectAsync)
		Catch ex As Exception
			MessageBox.Show(ex.Message + Environment.NewLine + ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
		Finally
			Busyness.SetIdleness()
		End Try
	End Function

	Private Async Function InjectAsync() As Task
		Dim textureErrors As New Dictionary(Of String, String)
		Dim copyPath As String
		Try
			Busyness.SetBusyness("Preparing textures...", _textureExports.Count)
			Dim collection = _textureExports.ToArray
			' Only the first package is updated, whichever packages matched; an empty package list
			' throws here and is shown by the catch below.
			Dim package = _allPackages.First
			' Fetches this package's own texture objects for all collected ids, so the updates
			' target objects that belong to this package's updater.
			Dim textures = package.GetTextures(collection.Select(Function(x) x.Key).ToArray)
			Dim localFac As New LocalTFCFactory
			Dim externalFac As New ExternalTFCFactory
			Dim textureFileUpdates As New List(Of TextureUpdate)
			For i As Integer = 0 To collection.Count - 1
				Dim item = collection(i)
				Try
					Dim texEx = item.Value
					Dim texture = textures.FirstOrDefault(Function(x) x.ObjectId.Id = texEx.Texture.ObjectId.Id)
					' Textures that this package does not contain are skipped silently rather than
					' reported as errors.
					If (texture IsNot Nothing) Then
						Dim info = texEx.Texture.GetDDSTextureData(texEx.DDSFileInfo)
						textureFileUpdates.Add(New TextureUpdate(texture, info, Nothing))
					End If
				Catch ex As Exception
					textureErrors.Add(item.Key, ex.Message)
				End Try
				Busyness.SetProgress(i + 1)
				If Busyness.IsCancelling Then Exit For
			Next
			' Also reached after a cancel, so the copy holds whatever updates were gathered before
			' stopping.
			Busyness.SetBusyness("Updating package")
			Dim fInfo = package.FileInfo
			Dim fName = System.IO.Path.GetFileNameWithoutExtension(fInfo.FullName)
			' The original is never overwritten: for "Foo.upk" the result is "Foo_copy.upk" in the
			' same directory.
			copyPath = $"{fInfo.DirectoryName}\{fName}_copy{fInfo.Extension}"
			Dim nInfo As New System.IO.FileInfo(copyPath)
			' Any copy left by an earlier injection is replaced.
			If (nInfo.Exists) Then nInfo.Delete()
			package.Updater.UpdateTextures(textureFileUpdates)
			package.Updater.Write(nInfo, Nothing)
			_canExport = False
			Busyness.SetIdleness()
			If (textureErrors.Any) Then
				Dim vm As New ErrorReportViewModel($"{textureErrors.Count}/{_textureExports.Count} textures could not be injected", "Texture", "Error", textureErrors)
				Await _dialogDisplayer.ShowDialogAsync(vm)
			End If
			' Shown after the error report, if there is one, so the user sees failures before the
			' copy notice.
			ShowCreateCopyNotification(copyPath)
		Catch ex As Exception
			MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
		Finally
			Busyness.SetIdleness()
		End Try
	End Function
#End Region

End Class
End Namespace
