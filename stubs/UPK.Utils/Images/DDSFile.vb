' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Images.Converters

Namespace Images
    ''' <summary>
    ''' A DDS file as its header gives it: the pixel format and the mips, whose bytes are read from
    ''' the file when asked.
    ''' </summary>
    Public Interface IDDSFile
        ''' <summary>Unknown for a pixel format that the stand-in cannot write or decode.</summary>
        ReadOnly Property PixelFormat As UPixelFormat
        ''' <summary>The size of the first (largest) mip.</summary>
        ReadOnly Property SizeX As UInteger
        ReadOnly Property SizeY As UInteger
        ''' <summary>Largest first; none for an Unknown pixel format.</summary>
        ReadOnly Property Mipmaps As IReadOnlyList(Of IDDSFileMip)
        ''' <summary>
        ''' Why the file cannot replace a texture of that info, Nothing when it can: its pixel format
        ''' must be supported and the texture's, its size of the texture's aspect ratio. The plain
        ''' layout has no bulk data table, so hasBulkDataTable changes nothing.
        ''' </summary>
        Function GetImportErrorMessage(textureInfo As TextureInfo, hasBulkDataTable As Boolean) As String
    End Interface

    ''' <summary>
    ''' Reads DDS files: the 128-byte header (magic, DDS_HEADER, DDS_PIXELFORMAT), then the mips.
    ''' </summary>
    Public NotInheritable Class DDSFile
        Implements IDDSFile

        Private Const Magic As UInteger = &H20534444UI ' "DDS "
        Private Const HeaderSize As Integer = 128
        Private Const MipCountFlag As UInteger = &H20000UI
        Private Const FourCCFlag As UInteger = &H4UI

        Private ReadOnly _mipmaps As New List(Of IDDSFileMip)

        Private Sub New(pixelFormat As UPixelFormat, sizeX As UInteger, sizeY As UInteger)
            Me.PixelFormat = pixelFormat
            Me.SizeX = sizeX
            Me.SizeY = sizeY
        End Sub

        Public ReadOnly Property PixelFormat As UPixelFormat Implements IDDSFile.PixelFormat
        Public ReadOnly Property SizeX As UInteger Implements IDDSFile.SizeX
        Public ReadOnly Property SizeY As UInteger Implements IDDSFile.SizeY

        Public ReadOnly Property Mipmaps As IReadOnlyList(Of IDDSFileMip) Implements IDDSFile.Mipmaps
            Get
                Return _mipmaps
            End Get
        End Property

        ''' <summary>
        ''' Reads the header of a DDS file; the mips' bytes are read when asked. With validate, the
        ''' file must hold the bytes of every mip the header gives (else InvalidDataException).
        ''' </summary>
        Public Shared Function StubFromFile(file As FileInfo, validate As Boolean) As IDDSFile
            If file Is Nothing Then Throw New ArgumentNullException(NameOf(file))

            Dim header As UInteger()
            Dim length As Long
            Using reader As New BinaryReader(file.OpenRead())
                length = reader.BaseStream.Length
                If length < HeaderSize Then Throw New InvalidDataException($"{file.Name} is too short for a DDS file ({length} bytes).")
                header = Enumerable.Range(0, HeaderSize \ 4).Select(Function(x) reader.ReadUInt32()).ToArray()
            End Using
            If header(0) <> Magic OrElse header(1) <> 124 Then Throw New InvalidDataException($"{file.Name} is not a DDS file.")

            ' Words: 2 flags, 3 height, 4 width, 7 mip count, 20 pixel format flags, 21 FourCC, 22 bit count, 23-26 masks.
            Dim result As New DDSFile(GetPixelFormat(header), header(4), header(3))
            If result.PixelFormat = UPixelFormat.Unknown Then Return result
            Dim count = If((header(2) And MipCountFlag) <> 0, Math.Max(1UI, header(7)), 1UI)
            If count > 32 Then Throw New InvalidDataException($"{file.Name}: {count} mips.")
            Dim info = PixelFormatInfo.Create(result.PixelFormat)
            Dim offset As Long = HeaderSize
            For i = 0 To CInt(count) - 1
                Dim mip As New DDSFileMip(file, offset, Math.Max(1UI, result.SizeX >> i), Math.Max(1UI, result.SizeY >> i))
                mip.Size = CInt(info.GetDataSize(mip.SizeX, mip.SizeY))
                If validate AndAlso offset + mip.Size > length Then Throw New InvalidDataException($"{file.Name}: the {mip.SizeX}x{mip.SizeY} mip does not fit in the file.")
                result._mipmaps.Add(mip)
                offset += mip.Size
            Next
            Return result
        End Function

        Public Function GetImportErrorMessage(textureInfo As TextureInfo, hasBulkDataTable As Boolean) As String Implements IDDSFile.GetImportErrorMessage
            If textureInfo Is Nothing Then Throw New ArgumentNullException(NameOf(textureInfo))
            If Not PixelFormatInfo.IsSupported(PixelFormat) Then Return "The DDS file's pixel format is not supported."
            If PixelFormat <> textureInfo.PixelFormat Then Return $"The DDS file's pixel format ({PixelFormat}) is not the texture's ({textureInfo.PixelFormat})."
            If CLng(SizeX) * textureInfo.SizeY <> CLng(SizeY) * textureInfo.SizeX Then
                Return $"The DDS file's size ({SizeX}x{SizeY}) does not have the aspect ratio of the texture's ({textureInfo.SizeX}x{textureInfo.SizeY})."
            End If
            Return Nothing
        End Function

        ''' <summary>The supported format whose FourCC (or, without one, bit count and masks) the header gives; else Unknown.</summary>
        Private Shared Function GetPixelFormat(header As UInteger()) As UPixelFormat
            Dim hasFourCC = (header(20) And FourCCFlag) <> 0
            For Each candidate In [Enum].GetValues(GetType(UPixelFormat)).Cast(Of UPixelFormat)().Where(AddressOf PixelFormatInfo.IsSupported)
                Dim info = PixelFormatInfo.Create(candidate)
                If If(hasFourCC, info.IsCompressed AndAlso info.FourCC = header(21),
                      Not info.IsCompressed AndAlso info.BitCount = header(22) AndAlso info.Masks.SequenceEqual(header.Skip(23).Take(4))) Then Return candidate
            Next
            Return UPixelFormat.Unknown
        End Function

    End Class

    Friend NotInheritable Class DDSFileMip
        Implements IDDSFileMip

        Private ReadOnly _file As FileInfo
        Private ReadOnly _offset As Long

        Public Sub New(file As FileInfo, offset As Long, sizeX As UInteger, sizeY As UInteger)
            _file = file
            _offset = offset
            Me.SizeX = sizeX
            Me.SizeY = sizeY
        End Sub

        Public ReadOnly Property SizeX As UInteger Implements IDDSFileMip.SizeX
        Public ReadOnly Property SizeY As UInteger Implements IDDSFileMip.SizeY
        Public Property Size As Integer

        ''' <summary>Read from the file at each call.</summary>
        Public ReadOnly Property RawImageData As Byte() Implements IDDSFileMip.RawImageData
            Get
                Using reader As New BinaryReader(_file.OpenRead())
                    reader.BaseStream.Position = _offset
                    Dim data = reader.ReadBytes(Size)
                    If data.Length < Size Then Throw New EndOfStreamException($"{_file.Name}: the {SizeX}x{SizeY} mip does not fit in the file.")
                    Return data
                End Using
            End Get
        End Property
    End Class
End Namespace
