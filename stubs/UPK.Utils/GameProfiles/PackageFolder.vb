' Stands in for the maker's UPK.Utils library.
Imports System.IO

Namespace GameProfiles
    Friend NotInheritable Class PackageFolder
        Implements IPackageFolder

        Public Sub New(gameComponent As IGameComponent, directory As DirectoryInfo)
            If gameComponent Is Nothing Then Throw New ArgumentNullException(NameOf(gameComponent))
            If directory Is Nothing Then Throw New ArgumentNullException(NameOf(directory))

            Me.GameComponent = gameComponent
            Me.Directory = directory
        End Sub

        Public ReadOnly Property GameComponent As IGameComponent Implements IPackageFolder.GameComponent
        Public ReadOnly Property Directory As DirectoryInfo Implements IPackageFolder.Directory

    End Class
End Namespace
