' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.Images
Imports UPK.Utils.Images.Converters

Namespace Adapters.Objects.Meshes.Textures
    ''' <summary>
    ''' Writes the diffuse textures of a LOD's sections as image files: the first resolved mip of
    ''' each texture, decoded to BGRA and handed with its size to the save action.
    ''' </summary>
    Public Class TextureWriter

        Private ReadOnly _lod As IMeshLODAdapter
        Private ReadOnly _resolver As IExternalStorageResolver
        Private ReadOnly _save As Action(Of FileInfo, Coords, Byte())

        Public Sub New(lod As IMeshLODAdapter, resolver As IExternalStorageResolver, save As Action(Of FileInfo, Coords, Byte()))
            If lod Is Nothing Then Throw New ArgumentNullException(NameOf(lod))
            If resolver Is Nothing Then Throw New ArgumentNullException(NameOf(resolver))
            If save Is Nothing Then Throw New ArgumentNullException(NameOf(save))
            _lod = lod
            _resolver = resolver
            _save = save
        End Sub

        ''' <summary>
        ''' Writes each texture once, as its object's file name with ".png", into folder. The result
        ''' gives the file of each material reference whose diffuse texture has image data.
        ''' </summary>
        Public Function Write(folder As DirectoryInfo) As IDictionary(Of IObjectReferenceAdapter, FileInfo)
            If folder Is Nothing Then Throw New ArgumentNullException(NameOf(folder))

            Dim result As New Dictionary(Of IObjectReferenceAdapter, FileInfo)
            Dim written As New Dictionary(Of ITexture2DAdapter, FileInfo)
            For Each section In _lod.GetMeshSections()
                Dim texture = section.DiffuseMaterial
                If texture Is Nothing OrElse result.ContainsKey(section.MaterialReference) Then Continue For

                Dim file As FileInfo = Nothing
                If Not written.TryGetValue(texture, file) Then
                    Dim mip = texture.GetFirstResolvedMip(_resolver)
                    Dim data = mip?.GetImageData(_resolver, False)
                    If data IsNot Nothing AndAlso data.HasLoadingError Then Throw New InvalidDataException($"{texture.Id}: {data.LoadingErrorMessage}")
                    If data?.Data Is Nothing Then Continue For

                    Dim size As New Coords(mip.SizeX, mip.SizeY)
                    Dim converter = PixelFormatInfo.Create(texture.PixelFormat).CreateConverter(texture.EncodingProfile)
                    Dim bgra = converter.ToBGRAImageData(size, New Coords(mip.LastMipSizeX, mip.LastMipSizeY), mip.SubMipIndex, data.Data)
                    file = New FileInfo(Path.Combine(folder.FullName, texture.ObjectId.GetFileName(".png")))
                    _save(file, size, bgra)
                    written.Add(texture, file)
                End If
                result.Add(section.MaterialReference, file)
            Next
            Return result
        End Function

    End Class
End Namespace
