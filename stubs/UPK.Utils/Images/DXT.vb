' Stands in for the maker's UPK.Utils library.
Imports System.IO
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.PackageProfiles

Namespace Images
    ''' <summary>
    ''' Writes DDS files: the 128-byte header (magic, DDS_HEADER, DDS_PIXELFORMAT) and the data.
    ''' </summary>
    Public NotInheritable Class DXT

        Private Const Magic As UInteger = &H20534444UI ' "DDS "
        Private Const CapsHeightWidthPixelFormat As UInteger = &H1007UI
        Private Const PitchFlag As UInteger = &H8UI
        Private Const LinearSizeFlag As UInteger = &H80000UI
        Private Const TextureCaps As UInteger = &H1000UI

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A DDS file holding one mip of sizeX x sizeY. The profile does not change the data: the
        ''' plain layout stores every platform's data as on PC.
        ''' </summary>
        Public Shared Function CreateDDS(sizeX As UInteger, sizeY As UInteger, pixelFormat As UPixelFormat, profile As ITextureEncodingProfile, imageData As Byte()) As Byte()
            If imageData Is Nothing Then Throw New ArgumentNullException(NameOf(imageData))
            Dim info = PixelFormatInfo.Create(pixelFormat)

            Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
                writer.Write(Magic)
                writer.Write(124UI) ' header size
                writer.Write(CapsHeightWidthPixelFormat Or If(info.IsCompressed, LinearSizeFlag, PitchFlag))
                writer.Write(sizeY)
                writer.Write(sizeX)
                writer.Write(CUInt(If(info.IsCompressed, info.GetDataSize(sizeX, sizeY), info.GetDataSize(sizeX, 1))))
                writer.Write(0UI) ' depth
                writer.Write(0UI) ' mip count
                writer.Write(New Byte(11 * 4 - 1) {}) ' reserved
                writer.Write(32UI) ' pixel format size
                writer.Write(info.DDSFlags)
                writer.Write(info.FourCC)
                writer.Write(info.BitCount)
                For Each mask In info.Masks
                    writer.Write(mask)
                Next
                writer.Write(TextureCaps)
                writer.Write(New Byte(4 * 4 - 1) {}) ' caps 2 to 4, reserved
                writer.Write(imageData)
                Return stream.ToArray()
            End Using
        End Function

    End Class
End Namespace
