Imports System.IO
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images.Converters

Namespace Repositories
    ''' <summary>
    ''' Finds, once, where a texture's first used mip lies and whether it can be exported.
    ''' </summary>
    Friend NotInheritable Class TextureData
        Implements ITextureData

        Public Sub New(texture As ITexture2DAdapter, resolver As IExternalStorageResolver, gameComponent As IGameComponent)
            ' Every property is set only in this constructor, so the mips are read once per
            ' texture instance.
            TextureType = texture.TextureType
            IsMainGame = Not gameComponent.IsDLC
            ' The full list is needed both to tell empty mips from no mips and to give the used
            ' mip's index among all mips.
            Dim allMips = texture.GetMipmaps(MipLoadMode.All, AccessMode.Default, False).ToList()
            Try
                ' The mips come from the highest quality down, so the first one returned is the
                ' largest, and an empty sequence leaves the property Nothing.
                FirstUsedMipmap = texture.GetMipmaps(MipLoadMode.FromHighestQuality, AccessMode.Default, True).FirstOrDefault()
            Catch ex As InvalidDataException
                StorageName = UConstants.MipmapErrorStorageName
                ' Returning here leaves IsSupported, IsMissingTFC and HasWarning False, so damaged
                ' mips count only as an error.
                HasError = True
                Return
            End Try

            If FirstUsedMipmap Is Nothing Then
                ' If mips exist but none holds data, the storage name is the empty-mipmap name; if
                ' there are no mips at all, it is the no-mipmap name.
                StorageName = If(allMips.Any(), UConstants.EmptyMipmapStorageName, UConstants.NoMipmapStorageName)
            ElseIf FirstUsedMipmap.StorageType = BulkDataStorageType.TextureFileCache Then
                ' The index is taken from the full list, not the used list, so the TFC is looked
                ' up for the mip's real position.
                StorageName = texture.GetTFCName(resolver, allMips.IndexOf(FirstUsedMipmap))
                If StorageName Is Nothing Then
                    ' A texture that names no TFC has its mips in another package: there is no TFC file.
                    StorageName = UConstants.LocalStorageAsExternalPackageName
                Else
                    Dim tfcFile = resolver.GetTFCFile(StorageName)
                    IsMissingTFC = Not tfcFile.Exists
                    ' The trailing separator keeps a folder such as "DLC1" from matching a TFC
                    ' that lies in "DLC10".
                    Dim componentFolder = gameComponent.PackageFolder.Directory.FullName.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                    ' For a DLC this becomes True only when the TFC exists and lies outside the
                    ' component's own folder, while a base game stays True.
                    IsMainGame = IsMainGame OrElse Not (IsMissingTFC OrElse tfcFile.FullName.StartsWith(componentFolder, StringComparison.OrdinalIgnoreCase))
                End If
            Else
                StorageName = UConstants.LocalStorageName
            End If
            ' Only a missing TFC is an error at this point, because damaged mips have already
            ' returned above.
            HasError = IsMissingTFC
            IsSupported = FirstUsedMipmap IsNot Nothing AndAlso Not IsMissingTFC AndAlso
                StorageTypes.SupportedStorageType.Contains(texture.StorageType) AndAlso PixelFormatInfo.IsSupported(texture.PixelFormat)
            ' A warning and an error never hold together; for example, an existing TFC with an
            ' unsupported pixel format gives a warning only.
            HasWarning = Not HasError AndAlso Not IsSupported
        End Sub

        ''' <summary>A TFC name or one of the UConstants storage names.</summary>
        Public ReadOnly Property StorageName As String
        Public ReadOnly Property IsMissingTFC As Boolean Implements ITextureData.IsMissingTFC
        Public ReadOnly Property IsSupported As Boolean Implements ITextureData.IsSupported
        Public ReadOnly Property IsMainGame As Boolean Implements ITextureData.IsMainGame
        Public ReadOnly Property HasError As Boolean Implements ITextureData.HasError
        Public ReadOnly Property HasWarning As Boolean Implements ITextureData.HasWarning
        Public ReadOnly Property TextureType As TextureType Implements ITextureData.TextureType
        Public ReadOnly Property FirstUsedMipmap As IMipmapAdapter Implements ITextureData.FirstUsedMipmap

    End Class
End Namespace
