' Stands in for the maker's UPK.Utils library.

''' <summary>
''' MD5 checksums of image data, as the program shows and compares them.
''' </summary>
Public NotInheritable Class MD5

    Private Sub New()
    End Sub

    ''' <summary>The MD5 of data as lower-case hex.</summary>
    Public Shared Function GetChecksumHexString(data As Byte()) As String
        If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
        Using algorithm = System.Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(algorithm.ComputeHash(data)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

End Class
