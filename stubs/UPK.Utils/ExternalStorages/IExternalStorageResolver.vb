' Stands in for the maker's UPK.Utils library.
Imports System.IO

Namespace ExternalStorages
    ''' <summary>
    ''' Finds the files that hold data stored outside a package.
    ''' </summary>
    Public Interface IExternalStorageResolver
        ''' <summary>The texture file cache of that name (it may not exist).</summary>
        Function GetTFCFile(tfcName As String) As FileInfo
    End Interface

    ''' <summary>
    ''' Resolves a TFC name to the file &lt;name&gt;.tfc in the folder of the packages.
    ''' </summary>
    Public Class ExternalStorageResolver
        Implements IExternalStorageResolver

        Private ReadOnly _directory As DirectoryInfo

        Public Sub New(directory As DirectoryInfo)
            If directory Is Nothing Then Throw New ArgumentNullException(NameOf(directory))
            _directory = directory
        End Sub

        Public Function GetTFCFile(tfcName As String) As FileInfo Implements IExternalStorageResolver.GetTFCFile
            If String.IsNullOrEmpty(tfcName) Then Throw New ArgumentNullException(NameOf(tfcName))
            Return New FileInfo(Path.Combine(_directory.FullName, tfcName & ".tfc"))
        End Function
    End Class
End Namespace
