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

        Private _sourceFiles As FileInfo()
        Private ReadOnly _sourcePackages As New Dictionary(Of FileInfo, PackageAdapter)

        ''' <summary>
        ''' Looks through the .upk files under the folders, in path order. Compressed packages,
        ''' which the stand-in cannot read, are passed over. The file list and each package read
        ''' are kept, so each proxy texture does not read every package again.
        ''' </summary>
        Public Function GetTextureSourcePackage(objectId As ObjectId, offset As Integer) As IExternalPackage Implements IExternalStorageResolver.GetTextureSourcePackage
            If objectId Is Nothing Then Throw New ArgumentNullException(NameOf(objectId))

            If _sourceFiles Is Nothing Then _sourceFiles = _directories.SelectMany(Function(x) x.GetFiles("*.upk", SearchOption.AllDirectories)).GroupBy(Function(x) x.FullName).Select(Function(x) x.First()).OrderBy(Function(x) x.FullName).ToArray()
            For Each file In _sourceFiles
                Dim adapter As PackageAdapter = Nothing
                If Not _sourcePackages.TryGetValue(file, adapter) Then
                    Dim package = UPKPackage.GetPackage(file, Nothing)
                    Try
                        package.ReadHeader(Platforms.Unknown, CompressionFlag.None)
                        adapter = New PackageAdapter(package, GameProfileReader.ObjectDescriptors, Nothing)
                    Catch ex As NotSupportedException
                    End Try
                    _sourcePackages.Add(file, adapter)
                End If
                If adapter Is Nothing Then Continue For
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
