' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace GameProfiles
    ''' <summary>
    ''' A game read from a game profile, or an unknown game for a folder without one.
    ''' </summary>
    Friend NotInheritable Class Game
        Implements IGame

        Private ReadOnly _components As New List(Of IGameComponent)
        Private ReadOnly _excludedFiles As Regex()

        ''' <param name="excludedFiles">File names, with * and ? as wildcards, compared without case.</param>
        Public Sub New(folder As DirectoryInfo, displayName As String, isUnknownGame As Boolean, platform As Platforms,
                       enableCustomTFCs As Boolean, excludedFiles As IEnumerable(Of String))
            If folder Is Nothing Then Throw New ArgumentNullException(NameOf(folder))
            If excludedFiles Is Nothing Then Throw New ArgumentNullException(NameOf(excludedFiles))

            Me.DisplayName = If(String.IsNullOrWhiteSpace(displayName), folder.Name, displayName)
            Me.IsUnknownGame = isUnknownGame
            Me.Platform = platform
            Me.EnableCustomTFCs = enableCustomTFCs
            _excludedFiles = excludedFiles.Select(Function(x) New Regex("^" & Regex.Escape(x).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase)).ToArray()
            _components.Add(New GameComponent(Me, Me.DisplayName, False, folder))
        End Sub

        Public ReadOnly Property DisplayName As String Implements IGame.DisplayName
        Public ReadOnly Property IsUnknownGame As Boolean Implements IGame.IsUnknownGame
        Public ReadOnly Property Platform As Platforms Implements IGame.Platform
        Public ReadOnly Property EnableCustomTFCs As Boolean Implements IGame.EnableCustomTFCs

        Public ReadOnly Property Components As IReadOnlyList(Of IGameComponent) Implements IGame.Components
            Get
                Return _components
            End Get
        End Property

        Public Sub AddDLC(folder As DirectoryInfo, displayName As String)
            If folder Is Nothing Then Throw New ArgumentNullException(NameOf(folder))
            _components.Add(New GameComponent(Me, If(String.IsNullOrWhiteSpace(displayName), folder.Name, displayName), True, folder))
        End Sub

        Public Function CreateDefaultPackageFolder() As IPackageFolder Implements IGame.CreateDefaultPackageFolder
            Return _components(0).PackageFolder
        End Function

        Public Function IsExcludedFile(file As FileInfo) As Boolean Implements IGame.IsExcludedFile
            If file Is Nothing Then Throw New ArgumentNullException(NameOf(file))
            Return _excludedFiles.Any(Function(x) x.IsMatch(file.Name))
        End Function

    End Class
End Namespace
