' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text
Imports Pfim
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.PackageProfiles

Namespace Images.Converters
    ''' <summary>
    ''' How a pixel format stores its pixels: blocks of BlockSize x BlockSize pixels taking
    ''' BlockBytes each, and its DDS pixel format. Known for DXT1, DXT3, DXT5, A8R8G8B8 and G8.
    ''' </summary>
    Public NotInheritable Class PixelFormatInfo

        Private Shared ReadOnly Infos As New Dictionary(Of UPixelFormat, PixelFormatInfo) From {
            {UPixelFormat.DXT1, New PixelFormatInfo(UPixelFormat.DXT1, 4, 8, &H4UI, "DXT1", 0, {0UI, 0UI, 0UI, 0UI})},
            {UPixelFormat.DXT3, New PixelFormatInfo(UPixelFormat.DXT3, 4, 16, &H4UI, "DXT3", 0, {0UI, 0UI, 0UI, 0UI})},
            {UPixelFormat.DXT5, New PixelFormatInfo(UPixelFormat.DXT5, 4, 16, &H4UI, "DXT5", 0, {0UI, 0UI, 0UI, 0UI})},
            {UPixelFormat.A8R8G8B8, New PixelFormatInfo(UPixelFormat.A8R8G8B8, 1, 4, &H41UI, Nothing, 32, {&HFF0000UI, &HFF00UI, &HFFUI, &HFF000000UI})},
            {UPixelFormat.G8, New PixelFormatInfo(UPixelFormat.G8, 1, 1, &H20000UI, Nothing, 8, {&HFFUI, 0UI, 0UI, 0UI})}
        }

        Private ReadOnly _fourCC As String

        Private Sub New(pixelFormat As UPixelFormat, blockSize As Integer, blockBytes As Integer, ddsFlags As UInteger, fourCC As String, bitCount As UInteger, masks As UInteger())
            Me.PixelFormat = pixelFormat
            Me.BlockSize = blockSize
            Me.BlockBytes = blockBytes
            Me.DDSFlags = ddsFlags
            _fourCC = fourCC
            Me.BitCount = bitCount
            Me.Masks = masks
        End Sub

        Public ReadOnly Property PixelFormat As UPixelFormat
        Friend ReadOnly Property BlockSize As Integer
        Friend ReadOnly Property BlockBytes As Integer
        ''' <summary>DDS_PIXELFORMAT flags: 0x4 FourCC, 0x40 RGB, 0x1 alpha, 0x20000 luminance.</summary>
        Friend ReadOnly Property DDSFlags As UInteger
        Friend ReadOnly Property BitCount As UInteger
        ''' <summary>Red, green, blue and alpha masks.</summary>
        Friend ReadOnly Property Masks As UInteger()

        Friend ReadOnly Property IsCompressed As Boolean
            Get
                Return _fourCC IsNot Nothing
            End Get
        End Property

        Friend ReadOnly Property FourCC As UInteger
            Get
                Return If(IsCompressed, BitConverter.ToUInt32(Encoding.ASCII.GetBytes(_fourCC), 0), 0UI)
            End Get
        End Property

        ''' <summary>Throws NotSupportedException for a format the stand-in cannot write or decode.</summary>
        Public Shared Function Create(pixelFormat As UPixelFormat) As PixelFormatInfo
            Dim info As PixelFormatInfo = Nothing
            If Not Infos.TryGetValue(pixelFormat, info) Then Throw New NotSupportedException($"The pixel format {pixelFormat} is not supported.")
            Return info
        End Function

        Public Shared Function IsSupported(pixelFormat As UPixelFormat) As Boolean
            Return Infos.ContainsKey(pixelFormat)
        End Function

        ''' <summary>The bytes of a sizeX x sizeY image, in whole blocks.</summary>
        Public Function GetDataSize(sizeX As Long, sizeY As Long) As Long
            Return Math.Max(1, (sizeX + BlockSize - 1) \ BlockSize) * Math.Max(1, (sizeY + BlockSize - 1) \ BlockSize) * BlockBytes
        End Function

        ''' <summary>The profile does not change the decoding: the plain layout stores data as on PC.</summary>
        Public Function CreateConverter(profile As ITextureEncodingProfile) As IPixelFormatConverter
            Return New PixelFormatConverter(Me)
        End Function

    End Class

    ''' <summary>
    ''' Decodes image data of one pixel format to 4 bytes per pixel in B, G, R, A order.
    ''' </summary>
    Public Interface IPixelFormatConverter
        ''' <summary>
        ''' The size that the data holds: the given size scaled by a power of two until the data's
        ''' length fits; the given size when none fits.
        ''' </summary>
        Function GetDataSizeXY(sizeX As UInteger, sizeY As UInteger, data As Byte()) As Coords
        ''' <summary>The plain layout has no sub-mips, so lastMipSize is not used and subMipIndex must be 0.</summary>
        Function ToBGRAImageData(size As Coords, lastMipSize As Coords, subMipIndex As Integer, data As Byte()) As Byte()
    End Interface

    ''' <summary>
    ''' A8R8G8B8 is already B, G, R, A in memory, G8 is spread over B, G and R; DXT blocks are
    ''' decoded by Pfim from a DDS file made of the data.
    ''' </summary>
    Friend NotInheritable Class PixelFormatConverter
        Implements IPixelFormatConverter

        Private ReadOnly _info As PixelFormatInfo

        Public Sub New(info As PixelFormatInfo)
            _info = info
        End Sub

        Public Function GetDataSizeXY(sizeX As UInteger, sizeY As UInteger, data As Byte()) As Coords Implements IPixelFormatConverter.GetDataSizeXY
            If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
            Dim x As Long = sizeX
            Dim y As Long = sizeY
            If x = 0 OrElse y = 0 Then Return New Coords(sizeX, sizeY)
            Do While x > 1 AndAlso y > 1 AndAlso _info.GetDataSize(x, y) > data.Length
                x \= 2
                y \= 2
            Loop
            Do While _info.GetDataSize(x, y) < data.Length AndAlso x < UShort.MaxValue
                x *= 2
                y *= 2
            Loop
            If _info.GetDataSize(x, y) = data.Length Then Return New Coords(CUInt(x), CUInt(y))
            Return New Coords(sizeX, sizeY)
        End Function

        Public Function ToBGRAImageData(size As Coords, lastMipSize As Coords, subMipIndex As Integer, data As Byte()) As Byte() Implements IPixelFormatConverter.ToBGRAImageData
            If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
            If subMipIndex <> 0 Then Throw New NotSupportedException("Sub-mips are not supported.")
            Dim needed = _info.GetDataSize(size.X, size.Y)
            If data.Length < needed Then Throw New InvalidDataException($"A {size.X}x{size.Y} {_info.PixelFormat} image needs {needed} bytes, the data has {data.Length}.")

            Dim pixelCount = CInt(size.X * size.Y)
            Dim result = New Byte(pixelCount * 4 - 1) {}
            Select Case _info.PixelFormat
                Case UPixelFormat.A8R8G8B8
                    Buffer.BlockCopy(data, 0, result, 0, result.Length)
                Case UPixelFormat.G8
                    For i = 0 To pixelCount - 1
                        result(i * 4) = data(i)
                        result(i * 4 + 1) = data(i)
                        result(i * 4 + 2) = data(i)
                        result(i * 4 + 3) = 255
                    Next
                Case Else
                    Decode(size, data, result)
            End Select
            Return result
        End Function

        ''' <summary>Pfim gives B, G, R (and A) rows padded to whole blocks.</summary>
        Private Sub Decode(size As Coords, data As Byte(), result As Byte())
            Using stream As New MemoryStream(DXT.CreateDDS(size.X, size.Y, _info.PixelFormat, Nothing, data)),
                  image = Global.Pfim.Pfim.FromStream(stream, New PfimConfig())
                Dim bytesPerPixel = image.BitsPerPixel \ 8
                For y = 0 To CInt(size.Y) - 1
                    For x = 0 To CInt(size.X) - 1
                        Dim source = y * image.Stride + x * bytesPerPixel
                        Dim target = (y * CInt(size.X) + x) * 4
                        Buffer.BlockCopy(image.Data, source, result, target, 3)
                        result(target + 3) = If(bytesPerPixel = 4, image.Data(source + 3), CByte(255))
                    Next
                Next
            End Using
        End Sub

    End Class
End Namespace
