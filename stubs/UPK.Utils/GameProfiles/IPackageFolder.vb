' Stands in for the maker's UPK.Utils library.
Imports System.IO

Namespace GameProfiles
    ''' <summary>
    ''' The folder holding the packages of one game component.
    ''' </summary>
    Public Interface IPackageFolder
        ReadOnly Property GameComponent As IGameComponent
        ReadOnly Property Directory As DirectoryInfo
    End Interface
End Namespace
