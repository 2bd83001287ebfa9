Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Images

Namespace TexturePacks
    ''' <summary>
    ''' A workspace DDS file matched to a package texture by id, and why it cannot replace it.
    ''' </summary>
    Public Class TextureImportInfo
        Public Property DDSFileInfo As IO.FileInfo
        Public Property DDSTextureInfo As IDDSFile
        Public Property PackageTextureInfo As TextureInfo
        ''' <summary>Nothing when the DDS file can replace the texture.</summary>
        Public Property ImportErrorMessage As String
    End Class
End Namespace
