' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO

Namespace GameProfiles
    ''' <summary>
    ''' A game: a folder of packages, described by its game profile or, without one, unknown.
    ''' </summary>
    Public Interface IGame
        ReadOnly Property DisplayName As String
        ''' <summary>True when no game profile describes the folder.</summary>
        ReadOnly Property IsUnknownGame As Boolean
        ReadOnly Property Platform As Platforms
        ''' <summary>The profile flag EnableCustomTFCs: texture packs may write their own TFC files.</summary>
        ReadOnly Property EnableCustomTFCs As Boolean
        ''' <summary>The base game first, then the DLCs in profile order.</summary>
        ReadOnly Property Components As IReadOnlyList(Of IGameComponent)
        ''' <summary>The package folder of the base game.</summary>
        Function CreateDefaultPackageFolder() As IPackageFolder
        ''' <summary>True when the file's name matches one of the profile's excluded files.</summary>
        Function IsExcludedFile(file As FileInfo) As Boolean
    End Interface
End Namespace
