' Stands in for the maker's UPK.Utils library.
Namespace Packages
    ''' <summary>
    ''' Raised for a file that does not start with the package tag.
    ''' </summary>
    Public Class InvalidPackageSignatureException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
