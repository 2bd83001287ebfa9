Imports System.Configuration
Imports System.IO
Imports UPK.Explorer.Repositories
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles

Namespace Utils
''' <summary>
''' The workspace folder and mode, read once from the appSettings of App.config ("WorkspaceFolder",
''' "Mode"). Without a folder setting the workspace is "Workspace" under the user's documents.
''' Each game component has its folder in it, with Import\Textures for the DDS files that replace
''' textures and Export for what the program writes.
''' </summary>
Public NotInheritable Class Workspace

    Private Shared _mode As New Lazy(Of Mode)(
        Function()
            Dim value As Mode
            If [Enum].TryParse(ConfigurationManager.AppSettings("Mode"), True, value) Then Return value
            Return Mode.Standard
        End Function)

    Private Shared ReadOnly _folder As New Lazy(Of DirectoryInfo)(
        Function()
            Dim path = ConfigurationManager.AppSettings("WorkspaceFolder")
            If String.IsNullOrWhiteSpace(path) Then
                path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "UPK Explorer", "Workspace")
            End If
            Return New DirectoryInfo(Environment.ExpandEnvironmentVariables(path))
        End Function)

    ''' <summary>The DDS files of each import folder listed so far, by file name without extension.</summary>
    Private Shared ReadOnly _importFiles As New Concurrent.ConcurrentDictionary(Of String, IDictionary(Of String, FileInfo))(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>Set only by the tests, which run in each mode.</summary>
    Public Shared Property Mode As Mode
        Get
            Return _mode.Value
        End Get
        Friend Set(value As Mode)
            _mode = New Lazy(Of Mode)(Function() value)
        End Set
    End Property

    Public Shared ReadOnly Property Folder As DirectoryInfo
        Get
            Return _folder.Value
        End Get
    End Property

    ''' <summary>
    ''' The DDS file of an exported texture: Export\Textures\&lt;pixel format&gt;\&lt;texture id&gt;.dds in
    ''' the component's folder.
    ''' </summary>
    Public Shared Function GetExportTextureFileInfo(gameComponent As IGameComponent, objectId As ObjectId, pixelFormat As UPixelFormat) As FileInfo
        If objectId Is Nothing Then Throw New ArgumentNullException(NameOf(objectId))
        Return New FileInfo(Path.Combine(GetComponentFolderPath(gameComponent), "Export", "Textures", pixelFormat.ToString(), objectId.GetFileName(".dds")))
    End Function

    ''' <summary>
    ''' The DDS files in the component's Import\Textures folder and below that replace textures of
    ''' the repository, by texture id: a file's name is the id as GetExportTextureFileInfo writes it;
    ''' of two files for one id, the first by path counts. A folder is listed once, until Clear.
    ''' </summary>
    Public Shared Function GetImportTextures(gameComponent As IGameComponent, textureRepository As ITextureRepository) As IDictionary(Of String, FileInfo)
        If textureRepository Is Nothing Then Throw New ArgumentNullException(NameOf(textureRepository))
        Dim files = _importFiles.GetOrAdd(Path.Combine(GetComponentFolderPath(gameComponent), "Import", "Textures"), AddressOf GetDDSFiles)
        Dim result As New Dictionary(Of String, FileInfo)(StringComparer.OrdinalIgnoreCase)
        For Each texture In textureRepository.IdentifiedTextures
            Dim file As FileInfo = Nothing
            If files.TryGetValue(ToFileName(texture.Id), file) Then result(texture.Id) = file
        Next
        Return result
    End Function

    ''' <summary>Forgets the import folders listed so far, so that files added or removed since are seen.</summary>
    Public Shared Sub Clear()
        _importFiles.Clear()
    End Sub

    ''' <summary>Export\Packages in the component's folder.</summary>
    Public Shared Function GetExportPackageFolderPath(gameComponent As IGameComponent) As String
        Return Path.Combine(GetComponentFolderPath(gameComponent), "Export", "Packages")
    End Function

    ''' <summary>Export\BinaryData in the component's folder: the objects' data exported and imported.</summary>
    Public Shared Function GetExportBinaryDataFolderPath(gameComponent As IGameComponent) As String
        Return Path.Combine(GetComponentFolderPath(gameComponent), "Export", "BinaryData")
    End Function

    ''' <summary>Export\TexturePack in the component's folder: the texture pack's files.</summary>
    Public Shared Function GetExportTexturePackFolderPath(gameComponent As IGameComponent) As String
        Return Path.Combine(GetComponentFolderPath(gameComponent), "Export", "TexturePack")
    End Function

    Private Shared Function GetDDSFiles(folderPath As String) As IDictionary(Of String, FileInfo)
        Dim result As New Dictionary(Of String, FileInfo)(StringComparer.OrdinalIgnoreCase)
        If Not Directory.Exists(folderPath) Then Return result
        For Each file In New DirectoryInfo(folderPath).GetFiles("*.dds", SearchOption.AllDirectories).OrderBy(Function(x) x.FullName, StringComparer.OrdinalIgnoreCase)
            Dim name = Path.GetFileNameWithoutExtension(file.Name)
            If Not result.ContainsKey(name) Then result.Add(name, file)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The component's folder in the workspace: one per game, and one per DLC inside its game's.
    ''' </summary>
    Private Shared Function GetComponentFolderPath(gameComponent As IGameComponent) As String
        If gameComponent Is Nothing Then Throw New ArgumentNullException(NameOf(gameComponent))
        Dim folderPath = Path.Combine(Folder.FullName, ToFileName(gameComponent.Game.DisplayName))
        If gameComponent.IsDLC Then folderPath = Path.Combine(folderPath, ToFileName(gameComponent.DisplayName))
        Return folderPath
    End Function

    Private Shared ReadOnly InvalidFileNameChars As Char() = Path.GetInvalidFileNameChars()

    Private Shared Function ToFileName(name As String) As String
        Return String.Concat(name.Select(Function(x) If(InvalidFileNameChars.Contains(x), "_"c, x)))
    End Function

End Class
End Namespace
