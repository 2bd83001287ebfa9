' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq

Namespace GameProfiles
    ''' <summary>
    ''' The base game or one DLC of a game.
    ''' </summary>
    Friend NotInheritable Class GameComponent
        Implements IGameComponent

        Public Sub New(game As IGame, displayName As String, isDLC As Boolean, folder As DirectoryInfo)
            If game Is Nothing Then Throw New ArgumentNullException(NameOf(game))

            Me.Game = game
            Me.DisplayName = displayName
            Me.IsDLC = isDLC
            PackageFolder = New PackageFolder(Me, folder)
        End Sub

        Public ReadOnly Property Game As IGame Implements IGameComponent.Game
        Public ReadOnly Property DisplayName As String Implements IGameComponent.DisplayName
        Public ReadOnly Property IsDLC As Boolean Implements IGameComponent.IsDLC
        Public ReadOnly Property PackageFolder As IPackageFolder Implements IGameComponent.PackageFolder

        Public ReadOnly Property TFCMappingFileName As String Implements IGameComponent.TFCMappingFileName
            Get
                Return If(IsDLC, "TexturePack_" & PackageFolder.Directory.Name, "TexturePack")
            End Get
        End Property

        Public Function GetPackageFiles() As IEnumerable(Of FileInfo) Implements IGameComponent.GetPackageFiles
            Dim folder = PackageFolder.Directory
            If Not folder.Exists Then Return Enumerable.Empty(Of FileInfo)()

            Dim root = FolderPath(folder)
            Dim innerFolders = Game.Components.Where(Function(x) x IsNot Me).
                Select(Function(x) FolderPath(x.PackageFolder.Directory)).
                Where(Function(x) x.Length > root.Length AndAlso x.StartsWith(root, StringComparison.OrdinalIgnoreCase)).ToArray()
            Return folder.GetFiles("*.upk", SearchOption.AllDirectories).
                Where(Function(x) Not Game.IsExcludedFile(x) AndAlso Not innerFolders.Any(Function(inner) x.FullName.StartsWith(inner, StringComparison.OrdinalIgnoreCase))).
                OrderBy(Function(x) x.FullName, StringComparer.OrdinalIgnoreCase).ToArray()
        End Function

        Private Shared Function FolderPath(folder As DirectoryInfo) As String
            Return folder.FullName.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        End Function

    End Class
End Namespace
