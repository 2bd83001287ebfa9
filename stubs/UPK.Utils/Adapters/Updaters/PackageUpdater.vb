' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Adapters.Updaters
Imports UPK.Utils.Compressions
Imports UPK.Utils.Images
Imports UPK.Utils.Packages

Namespace Adapters
    Partial Public Interface IPackageAdapter
        ''' <summary>The changes to write to a copy of the package.</summary>
        ReadOnly Property Updater As PackageUpdater
    End Interface

    Partial Public Class PackageAdapter

        Private _updater As PackageUpdater

        Public ReadOnly Property Updater As PackageUpdater Implements IPackageAdapter.Updater
            Get
                If _updater Is Nothing Then _updater = New PackageUpdater(_package, Me)
                Return _updater
            End Get
        End Property

    End Class
End Namespace

Namespace Adapters.Updaters
    ''' <summary>
    ''' New mips for a texture: those of a DDS file, to be stored in the package.
    ''' </summary>
    Public NotInheritable Class TextureUpdate

        ''' <param name="compressionFlag">How the mips' data is stored: the stand-in writes it uncompressed (None) only, as it reads no compressed mip data.</param>
        Public Sub New(texture As ITexture2DAdapter, data As IDDSFile, compressionFlag As CompressionFlag)
            If texture Is Nothing Then Throw New ArgumentNullException(NameOf(texture))
            If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
            If compressionFlag <> CompressionFlag.None Then Throw New NotSupportedException($"Compressed ({compressionFlag}) mip data is not supported.")
            Me.Texture = texture
            Me.Data = data
        End Sub

        Public ReadOnly Property Texture As ITexture2DAdapter
        Public ReadOnly Property Data As IDDSFile
    End Class

    ''' <summary>
    ''' The changes waiting to be written to a copy of a package: the textures whose mips are
    ''' replaced.
    ''' </summary>
    Public NotInheritable Class PackageUpdater

        Private ReadOnly _package As UPKPackage
        Private ReadOnly _adapter As IPackageAdapter
        Private ReadOnly _textureUpdates As New Dictionary(Of IObjectExportAdapter, TextureUpdate)

        Friend Sub New(package As UPKPackage, adapter As IPackageAdapter)
            _package = package
            _adapter = adapter
        End Sub

        ''' <summary>A later update of a texture replaces the earlier one.</summary>
        Public Sub UpdateTextures(updates As IEnumerable(Of TextureUpdate))
            If updates Is Nothing Then Throw New ArgumentNullException(NameOf(updates))
            For Each update In updates
                If Not _package.ObjectExports.Contains(TryCast(update.Texture.ExportObject, ObjectExport)) Then
                    Throw New ArgumentException($"{update.Texture.Id} is not one of this package's textures.", NameOf(updates))
                End If
                _textureUpdates(update.Texture.ExportObject) = update
            Next
        End Sub

        ''' <summary>
        ''' Writes a copy of the package with the updates to file, then forgets them; the package's
        ''' own file stays as it is. An updated texture's mip list is replaced by the new mips, stored
        ''' in the package; the data after it moves, and with it what points into the file: the
        ''' summary's table offsets, the exports' serial offsets and sizes and the offsets of the
        ''' mips stored in the package.
        ''' </summary>
        ''' <param name="compressionFlag">The copy's compression: the stand-in writes uncompressed packages (None) only.</param>
        Public Sub Write(file As FileInfo, compressionFlag As CompressionFlag)
            If file Is Nothing Then Throw New ArgumentNullException(NameOf(file))
            If compressionFlag <> CompressionFlag.None Then Throw New NotSupportedException($"Writing compressed ({compressionFlag}) packages is not supported.")

            Dim source = System.IO.File.ReadAllBytes(_package.File.FullName)
            Dim textures = _adapter.GetTextures().Cast(Of Texture2DAdapter)().ToArray()
            Dim updates = _textureUpdates.Values.Select(Function(x) (Texture:=DirectCast(x.Texture, Texture2DAdapter), Mips:=x.Data.Mipmaps.ToArray())).
                OrderBy(Function(x) x.Texture.MipsStart).ToArray()
            Dim mipData = updates.ToDictionary(Function(x) x.Texture.ExportObject, Function(x) x.Mips.Select(Function(mip) mip.RawImageData).ToArray())
            ' Where a position of the package file lies in the copy: after each replaced mip list
            ' that ends before it, moved by the difference in size.
            Dim moved = Function(position As Long) position + updates.Where(Function(x) x.Texture.MipsEnd <= position).
                Sum(Function(x) 4 + mipData(x.Texture.ExportObject).Sum(Function(data) 24L + data.Length) - (x.Texture.MipsEnd - x.Texture.MipsStart))

            Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
                Dim position = 0L
                For Each update In updates
                    writer.Write(source, CInt(position), CInt(update.Texture.MipsStart - position))
                    writer.Write(update.Mips.Length)
                    For i = 0 To update.Mips.Length - 1
                        Dim data = mipData(update.Texture.ExportObject)(i)
                        writer.Write(0UI) ' bulk flags: in the package
                        writer.Write(data.Length) ' element count
                        writer.Write(data.Length) ' size on disk
                        writer.Write(CInt(stream.Position) + 4)
                        writer.Write(data)
                        writer.Write(CInt(update.Mips(i).SizeX))
                        writer.Write(CInt(update.Mips(i).SizeY))
                    Next
                    position = update.Texture.MipsEnd
                Next
                writer.Write(source, CInt(position), source.Length - CInt(position))

                Dim patch = Sub(at As Long, value As Long)
                                stream.Position = moved(at)
                                writer.Write(CInt(value))
                            End Sub
                ' The summary: name count after the folder name's FString and the package flags, then
                ' the name, export and import count and offset, and the depends offset.
                Dim folderLength = BitConverter.ToInt32(source, 12)
                Dim tables = 20L + If(folderLength < 0, -2L * folderLength, folderLength)
                For Each at In {tables + 4, tables + 12, tables + 20, tables + 24}
                    patch(at, moved(BitConverter.ToInt32(source, CInt(at))))
                Next
                ' Each export: serial size at 32 and offset at 36; 68 bytes and its net objects long.
                Dim entry = CLng(BitConverter.ToInt32(source, CInt(tables + 12)))
                For Each export In _package.ObjectExports
                    patch(entry + 32, moved(export.SerializedData.Offset + export.SerializedData.Size) - moved(export.SerializedData.Offset))
                    patch(entry + 36, moved(export.SerializedData.Offset))
                    entry += 68 + 4L * BitConverter.ToInt32(source, CInt(entry + 44))
                Next
                For Each texture In textures.Where(Function(x) Not mipData.ContainsKey(x.ExportObject))
                    For Each mip In texture.Mipmaps.Where(Function(x) x.StorageType = BulkDataStorageType.Local)
                        patch(mip.DataPosition - 4, moved(mip.OffsetInFile))
                    Next
                Next
                System.IO.File.WriteAllBytes(file.FullName, stream.ToArray())
            End Using
            _textureUpdates.Clear()
        End Sub

    End Class
End Namespace
