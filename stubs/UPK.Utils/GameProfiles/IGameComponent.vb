' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO

Namespace GameProfiles
    ''' <summary>
    ''' A part of a game with its own package folder: the base game or one DLC.
    ''' </summary>
    Public Interface IGameComponent
        ReadOnly Property Game As IGame
        ReadOnly Property IsDLC As Boolean
        ReadOnly Property DisplayName As String
        ''' <summary>The base game's: the profile's folder (or the unknown game's); a DLC's: its Folder.</summary>
        ReadOnly Property PackageFolder As IPackageFolder
        ''' <summary>
        ''' The name, without extension, of the component's texture pack mapping file and of the
        ''' pack's own TFC: TexturePack for the base game, TexturePack_&lt;DLC folder name&gt; for a DLC.
        ''' </summary>
        ReadOnly Property TFCMappingFileName As String
        ''' <summary>
        ''' The .upk files in the package folder and below, by path; files the profile excludes and
        ''' those in the folder of another component inside this one are left out.
        ''' </summary>
        Function GetPackageFiles() As IEnumerable(Of FileInfo)
    End Interface
End Namespace
