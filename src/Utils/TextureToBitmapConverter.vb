' Converts raw texture data into a frozen WPF BitmapImage. The public overload chooses a pixel
' converter for the format, the converter yields BGRA bytes, and the last overload wraps those
' bytes in a GDI+ Bitmap, encodes it to PNG in memory and decodes that into a BitmapImage.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Media.Imaging
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Images

Namespace Utils
  Public Class TextureToBitmapConverter
    Public Shared Function GetBitmap(sizeX As UInteger, sizeY As UInteger, pixelFormat As UPixelFormat, imageData As Byte()) As BitmapImage
      Dim converter = PixelFormatConverter.Create(pixelFormat)

      Return GetBitmap(sizeX, sizeY, converter, imageData)
    End Function

    Private Shared Function GetBitmap(sizeX As UInteger, sizeY As UInteger, pixelConverter As IPixelFormatConverter, imageData As Byte()) As BitmapImage
      Dim newImageData = pixelConverter.ToBGRAImageData(sizeX, sizeY, imageData)

      ' Stride is four bytes per pixel, so a width of 256 gives 1024 bytes per row; CInt throws
      ' OverflowException for sizes above Integer.MaxValue.
      Return GetBitmap(CInt(sizeX), CInt(sizeY), CInt(sizeX) * 4, PixelFormat.Format32bppArgb, newImageData)
    End Function

    Private Shared Function GetBitmap(sizeX As Integer, sizeY As Integer, stride As Integer, format As PixelFormat, imageData As Byte()) As BitmapImage
      Dim result As BitmapImage = Nothing
      ' Pinning holds the array at a fixed address while the Bitmap reads through the raw pointer,
      ' and the Finally frees the pin even if encoding throws.
      Dim handle As GCHandle = GCHandle.Alloc(imageData, GCHandleType.Pinned)

      Try
        Dim scan = Marshal.UnsafeAddrOfPinnedArrayElement(imageData, 0)

        Using bmpStream As New MemoryStream()
          ' GDI+ stores Format32bppArgb pixels in memory as B, G, R, A bytes, which matches the
          ' converter's BGRA output.
          Using bitmap As New Bitmap(sizeX, sizeY, stride, PixelFormat.Format32bppArgb, scan)
            bitmap.Save(bmpStream, System.Drawing.Imaging.ImageFormat.Png)
            bmpStream.Position = 0

            result = New BitmapImage()
            result.BeginInit()
            result.StreamSource = bmpStream
            ' According to MSDN, "The default OnDemand cache option retains access
            ' to the stream until the image is needed.
            ' With this setting, the stream should
            ' be kept open."
            result.CacheOption = BitmapCacheOption.OnLoad
            ' With OnLoad, EndInit reads the whole PNG stream at this point, so disposing the
            ' MemoryStream at End Using does not affect the image.
            result.EndInit()
            ' Freeze to prevent error "Must create DependencySource on same Thread as the DependencyObject"
            result.Freeze()
          End Using
        End Using
      Finally
        handle.Free()
      End Try

      Return result
    End Function
  End Class
End Namespace
