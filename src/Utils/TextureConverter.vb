' Converts raw texture mip data into a DDS byte array, a frozen WPF BitmapImage or an image file.
' The public GetBitmap picks a converter for the pixel format and encoding profile and decodes the
' data to 32-bit BGRA. It hands the result to the private overload, which pins the buffer so a
' GDI+ bitmap can read it in place. That overload encodes the bitmap into a memory stream and
' loads the stream into the BitmapImage. SaveBitmap uses the same pinned wrapping to write already
' decoded BGRA data straight to a file.
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.Images
Imports System.Runtime.InteropServices
Imports UPK.Utils.Images.Converters

Namespace Utils
Public Class TextureConverter
    Shared Function GetDDS(
                       sizeX As UInteger, sizeY As UInteger,
                       pixelFormat As UPixelFormat,
                       profile As ITextureEncodingProfile,
                       imageData() As Byte
                              ) As Byte()
        Return DXT.CreateDDS(sizeX, sizeY, pixelFormat,
                             profile, imageData)
    End Function

    Shared Function GetBitmap(
                    sizeX As UInteger, sizeY As UInteger,
                    lastMipSizeX As UInteger, lastMipSizeY As UInteger,
                    subMipIndex As Integer,
                    pixelFormat As UPixelFormat,
                    profile As ITextureEncodingProfile,
                    imageData() As Byte,
                    decodeFullData As Boolean,
                    isAlphaEnabled As Boolean
                             ) As Windows.Media.Imaging.BitmapImage

        Dim formatInfo As PixelFormatInfo =
            PixelFormatInfo.Create(pixelFormat)
        Dim converter As IPixelFormatConverter = formatInfo.CreateConverter(profile)

        Dim imageSize As Coords = Nothing
        Dim imageLastMipSize As Coords = Nothing
        ' With decodeFullData, the converter measures the size from the data itself and the last
        ' mip is taken to be that same size. Otherwise the sizes supplied by the caller are used
        ' as given.
        If decodeFullData Then
            imageSize = converter.GetDataSizeXY(sizeX, sizeY, imageData)
            imageLastMipSize = imageSize
        Else
            imageSize = New Coords(sizeX, sizeY)
            imageLastMipSize = New Coords(lastMipSizeX, lastMipSizeY)
        End If

        Dim bgraData() As Byte = converter.ToBGRAImageData(imageSize, imageLastMipSize, subMipIndex, imageData)

        Return GetBitmap(
            imageSize,
            Drawing.Imaging.PixelFormat.Format32bppArgb,
            bgraData,
            isAlphaEnabled
                         )
    End Function


    Private Shared Function GetBitmap(
                                size As Coords,
                                pixelFormat As Drawing.Imaging.PixelFormat,
                                imageData() As Byte,
                                isAlphaEnabled As Boolean
                             ) As Windows.Media.Imaging.BitmapImage
        Dim bitmap As Windows.Media.Imaging.BitmapImage = Nothing

        ' Pinning stops the garbage collector from moving the array while the GDI+ bitmap points
        ' at it. The handle is freed in Finally only after the Using blocks have disposed that
        ' bitmap.
        Dim handle As GCHandle = GCHandle.Alloc(
            imageData, GCHandleType.Pinned
                                          )
        Try
            Dim address As IntPtr = Marshal.UnsafeAddrOfPinnedArrayElement(imageData, 0)

            Using memStream = New IO.MemoryStream()
                ' The stride is 4 bytes per pixel times the width, so a 256-pixel-wide image needs
                ' 1024 bytes per row. The array must hold at least width times height times 4
                ' bytes. Format32bppArgb stores each pixel in memory as B, G, R, A, which matches
                ' the BGRA data.
                Using decodedImage = New Drawing.Bitmap(
                        size.X,
                        size.Y,
                        size.X * 4,
                        Drawing.Imaging.PixelFormat.Format32bppArgb,
                        address
                                                       )
                    Dim imageFormat As Drawing.Imaging.ImageFormat =
                        Drawing.Imaging.ImageFormat.Bmp
                    ' PNG is chosen so the alpha channel is carried into the result when it is
                    ' wanted.
                    If isAlphaEnabled Then
                        imageFormat = Drawing.Imaging.ImageFormat.Png
                    End If

                    decodedImage.Save(memStream, imageFormat)
                    memStream.Position = 0
                    bitmap = New Windows.Media.Imaging.BitmapImage
                    bitmap.BeginInit()
                    bitmap.StreamSource = memStream
                    ' OnLoad reads the whole stream during EndInit, so the image stays valid after
                    ' the memory stream is disposed. Freeze then makes it read-only and usable
                    ' from other threads.
                    bitmap.CacheOption = Windows.Media.Imaging.BitmapCacheOption.OnLoad
                    bitmap.EndInit()
                    bitmap.Freeze()
                End Using
            End Using
        Finally
            handle.Free()
        End Try

        Return bitmap
    End Function

    Shared Sub SaveBitmap(
                fileInfo As IO.FileInfo,
                size As Coords,
                imageData() As Byte
                         )
        ' This uses the same pinned wrapping as GetBitmap. The size must match the data, with rows
        ' of size.X times 4 bytes.
        Dim handle As GCHandle = GCHandle.Alloc(
            imageData, GCHandleType.Pinned
                                      )
        Try
            Dim address As IntPtr = Marshal.UnsafeAddrOfPinnedArrayElement(imageData, 0)
            Using decodedImage As New Drawing.Bitmap(
                    size.X, size.Y, size.X * 4,
                    Drawing.Imaging.PixelFormat.Format32bppArgb,
                    address
                                                    )
                decodedImage.Save(fileInfo.FullName)
            End Using
        Finally
            handle.Free()
        End Try
    End Sub

End Class
End Namespace
