Imports System.Configuration
Imports System.IO
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles

Namespace Utils
''' <summary>
''' The workspace folder and mode, read once from the appSettings of App.config ("WorkspaceFolder",
''' "Mode"). Without a folder setting the workspace is "Workspace" under the user's documents.
''' </summary>
Public NotInheritable Class Workspace

    Private Shared ReadOnly _mode As New Lazy(Of Mode)(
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

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Mode As Mode
        Get
            Return _mode.Value
        End Get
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
        Return New FileInfo(Path.Combine(GetComponentFolderPath(gameComponent), "Export", "Textures", pixelFormat.ToString(), ToFileName(objectId.ToString()) & ".dds"))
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

    Private Shared Function ToFileName(name As String) As String
        Return String.Concat(name.Select(Function(x) If(Path.GetInvalidFileNameChars().Contains(x), "_"c, x)))
    End Function

End Class
End Namespace
