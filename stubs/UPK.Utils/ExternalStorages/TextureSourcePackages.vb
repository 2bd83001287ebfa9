' Stands in for the maker's UPK.Utils library.
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.ExternalStorages.Packages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages

Namespace ExternalStorages
    Partial Public Interface IExternalStorageResolver
        ''' <summary>
        ''' The package that holds the data of a proxy texture's mip: the package of the folder
        ''' that exports a texture with the same object id and keeps a mip in its own file at
        ''' offset. Nothing when no package does.
        ''' </summary>
        Function GetTextureSourcePackage(objectId As ObjectId, offset As Integer) As IExternalPackage
    End Interface

    Partial Public Class ExternalStorageResolver

        ''' <summary>
        ''' Looks through the .upk files under the folders, in path order. Compressed packages,
        ''' which the stand-in cannot read, are passed over.
        ''' </summary>
        Public Function GetTextureSourcePackage(objectId As ObjectId, offset As Integer) As IExternalPackage Implements IExternalStorageResolver.GetTextureSourcePackage
            If objectId Is Nothing Then Throw New ArgumentNullException(NameOf(objectId))

            For Each file In _directories.SelectMany(Function(x) x.GetFiles("*.upk", SearchOption.AllDirectories)).GroupBy(Function(x) x.FullName).Select(Function(x) x.First()).OrderBy(Function(x) x.FullName)
                Dim package = UPKPackage.GetPackage(file, Nothing)
                Try
                    package.ReadHeader(Platforms.Unknown, CompressionFlag.None)
                Catch ex As NotSupportedException
                    Continue For
                End Try
                Dim adapter As New PackageAdapter(package, GameProfileReader.ObjectDescriptors, Nothing)
                Dim texture = adapter.GetTextures({objectId.ToString()}).FirstOrDefault()
                If texture IsNot Nothing AndAlso texture.GetMipmaps(MipLoadMode.All, AccessMode.Default, False).
                        Any(Function(x) x.StorageType = BulkDataStorageType.Local AndAlso x.BulkDataOnDisk.Offset = offset) Then
                    Return New ExternalPackage(file)
                End If
            Next
            Return Nothing
        End Function

    End Class
End Namespace
