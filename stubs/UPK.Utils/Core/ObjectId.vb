' Stands in for the maker's UPK.Utils library.
Namespace Core
    ''' <summary>
    ''' Identifies an object of a package by its path name: its outers and its name joined by dots,
    ''' for example "Group.Texture". ToString gives the path name.
    ''' </summary>
    Public NotInheritable Class ObjectId

        Private ReadOnly _pathName As String

        Friend Sub New(pathName As String)
            If pathName Is Nothing Then Throw New ArgumentNullException(NameOf(pathName))
            _pathName = pathName
        End Sub

        Public Overrides Function ToString() As String
            Return _pathName
        End Function

        ''' <summary>The path name, as ToString gives it.</summary>
        Public ReadOnly Property Id As String
            Get
                Return _pathName
            End Get
        End Property

        ''' <summary>
        ''' A file name for the object: its path name, with the characters a file name cannot hold
        ''' replaced by "_", then extension (with its dot).
        ''' </summary>
        Public Function GetFileName(extension As String) As String
            Dim invalid = System.IO.Path.GetInvalidFileNameChars()
            Return New String(_pathName.Select(Function(c) If(invalid.Contains(c), "_"c, c)).ToArray()) & extension
        End Function

    End Class
End Namespace
