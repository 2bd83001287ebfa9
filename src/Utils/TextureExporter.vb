' Exports one texture instance as a DDS file to a workspace path fixed at construction. The
' constructor treats an existing file at that path as already exported. CanExport also requires
' the texture file cache to be present and the data to be supported. ExportDDS loads the first
' used mipmap and builds a DDS through TextureConverter.GetDDS. WriteDDS writes the bytes, marks
' the instance exported and raises Exported.
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Utils
Public Class TextureExporter
    Private ReadOnly _instance As Repositories.IReadOnlyTextureInstance
    Private ReadOnly _exportFile As IO.FileInfo
    Sub New(
           instance As Repositories.IReadOnlyTextureInstance,
           gameComponent As IGameComponent
           )
        _instance = instance
        ' The path depends on the game component, the export object id and the pixel format.
        _exportFile = Workspace.GetExportTextureFileInfo(gameComponent, _instance.Texture.ExportObject.ObjectId, _instance.Texture.PixelFormat)
        _isExported = _exportFile.Exists()
    End Sub

    Private _isExported As Boolean
    Public Event Exported As EventHandler
    ReadOnly Property IsExported As Boolean
        Get
            Return _isExported
        End Get
    End Property
    ReadOnly Property CanExport As Boolean
        Get
            Return Not _isExported AndAlso
                    Not _instance.Data.IsMissingTFC AndAlso _instance.Data.IsSupported
        End Get
    End Property

    Sub ExportDDS(resolver As IExternalStorageResolver)
        ' An already exported texture, a missing TFC or unsupported data makes the call a silent
        ' no-op. After a successful write CanExport turns false, so repeated calls do nothing.
        If Not CanExport Then Return

        If Not _instance.Data.FirstUsedMipmap Is Nothing Then
            Dim test = _instance.Texture.GetMipmaps(MipLoadMode.FromHighestQuality, AccessMode.Read, False).First
        End If
        If Not _instance.Data.FirstUsedMipmap Is Nothing Then
            Dim imageData As IMipmapImageData =
                _instance.Data.FirstUsedMipmap.GetImageData(resolver, True)
            ' On a loading error nothing is written, but the mip data and the package cache are
            ' still cleared below, so memory is released after every attempt.
            If Not imageData.HasLoadingError Then
                Dim dds() As Byte = TextureConverter.GetDDS(
                                        _instance.Data.FirstUsedMipmap.SizeX,
                                        _instance.Data.FirstUsedMipmap.SizeY,
                                        _instance.Texture.PixelFormat,
                                        _instance.Texture.EncodingProfile,
                                        imageData.Data
                                                             )
                WriteDDS(dds)
            End If
            ' This might not be necessary
            _instance.Data.FirstUsedMipmap.ClearImageData(resolver, False)
            _instance.Package.ClearCache() ' Important!!!
        End If

    End Sub

    Private Sub WriteDDS(dds() As Byte)
        If Not _exportFile.Directory.Exists() Then
            _exportFile.Directory.Create()
        End If

        ' FileMode.Create overwrites any existing file at the export path.
        Using writer As New IO.BinaryWriter(IO.File.Open(_exportFile.FullName, IO.FileMode.Create))
            writer.Write(dds)
        End Using
        ' The flag is set before the event is raised, so handlers already see IsExported as True.
        _isExported = True
        RaiseEvent Exported(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
