' Stands in for the maker's UPK.Utils library.
Imports System.IO

Namespace ExternalStorages.Packages
    ''' <summary>
    ''' A package that holds data for objects of other packages (the mips of their proxy textures).
    ''' </summary>
    Public Interface IExternalPackage
        ReadOnly Property FileInfo As FileInfo
    End Interface

    Friend NotInheritable Class ExternalPackage
        Implements IExternalPackage

        Public Sub New(fileInfo As FileInfo)
            If fileInfo Is Nothing Then Throw New ArgumentNullException(NameOf(fileInfo))
            Me.FileInfo = fileInfo
        End Sub

        Public ReadOnly Property FileInfo As FileInfo Implements IExternalPackage.FileInfo
    End Class
End Namespace
