' Stands in for the maker's UPK.Utils library.
Namespace GameProfiles
    ''' <summary>
    ''' Raised for a package file that the game profile excludes.
    ''' </summary>
    Public Class ExcludedFileException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
