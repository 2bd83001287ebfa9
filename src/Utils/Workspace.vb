Imports System.Configuration
Imports System.IO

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

End Class
End Namespace
