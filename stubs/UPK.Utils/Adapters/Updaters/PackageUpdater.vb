' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Adapters.Updaters
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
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
    ''' The changes waiting to be written to a package: the textures whose mips are replaced, the
    ''' saved objects; the tables are written as they are now.
    ''' </summary>
    Public NotInheritable Class PackageUpdater

        Private ReadOnly _package As UPKPackage
        Private ReadOnly _adapter As IPackageAdapter
        Private ReadOnly _textureUpdates As New Dictionary(Of IObjectExportAdapter, TextureUpdate)
        Private ReadOnly _objectUpdates As New Dictionary(Of IObjectExportAdapter, ObjectAdapter)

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
        ''' The saved objects whose data is written again: the net index and properties of an
        ''' object read from the package (its class data stays, unless edited), or the whole data
        ''' of a new object or of one whose data was replaced.
        ''' </summary>
        Public Sub UpdateObjects(results As IEnumerable(Of ObjectUpdateResult))
            If results Is Nothing Then Throw New ArgumentNullException(NameOf(results))
            For Each result In results
                Dim adapter = TryCast(result.Adapter, ObjectAdapter)
                If adapter Is Nothing OrElse Not _package.ObjectExports.Contains(TryCast(adapter.ExportObject, ObjectExport)) Then
                    Throw New ArgumentException($"{result.Adapter.Id} is not one of this package's objects.", NameOf(results))
                End If
                _objectUpdates(adapter.ExportObject) = adapter
            Next
        End Sub

        ''' <summary>
        ''' Writes the package with the updates to file, then forgets them. The name table gets the
        ''' added names, the import and export tables are written as they are; an updated texture's
        ''' mip list is replaced by the new mips, stored in the package; a deleted export keeps its
        ''' entry without data, a new export's data goes at the end. What moves moves what points
        ''' into the file: the summary's counts and offsets, the exports' serial offsets and sizes
        ''' and the offsets of the mips stored in the package. Written to the package's own file,
        ''' the package reads its tables again; else its file stays as it is.
        ''' </summary>
        ''' <param name="compressionFlag">The copy's compression: the stand-in writes uncompressed packages (None) only.</param>
        Public Sub Write(file As FileInfo, compressionFlag As CompressionFlag)
            If file Is Nothing Then Throw New ArgumentNullException(NameOf(file))
            If compressionFlag <> CompressionFlag.None Then Throw New NotSupportedException($"Writing compressed ({compressionFlag}) packages is not supported.")

            WritePackage(file, _textureUpdates, _objectUpdates, Nothing)
            _textureUpdates.Clear()
            _objectUpdates.Clear()
            If String.Equals(file.FullName, _package.File.FullName, StringComparison.OrdinalIgnoreCase) Then
                _package.ReadHeader(_package.Profile.Platform, CompressionFlag.None)
                _adapter.ClearCache()
            End If
        End Sub

        ''' <summary>
        ''' Writes to file a package that holds the data of export only, as read: the other exports
        ''' keep their entries, without data; the updates wait.
        ''' </summary>
        Friend Sub WriteObject(file As FileInfo, export As IObjectExportAdapter)
            WritePackage(file, New Dictionary(Of IObjectExportAdapter, TextureUpdate), New Dictionary(Of IObjectExportAdapter, ObjectAdapter), DirectCast(export, ObjectExport))
        End Sub

        ''' <summary>Writes the package with the updates; with kept, every other export is written without data.</summary>
        Private Sub WritePackage(file As FileInfo, textureUpdates As IDictionary(Of IObjectExportAdapter, TextureUpdate), objectUpdates As IDictionary(Of IObjectExportAdapter, ObjectAdapter), kept As ObjectExport)
            Dim isDropped = Function(x As ObjectExport) x.IsDeleted OrElse (kept IsNot Nothing AndAlso x IsNot kept)

            Dim source = System.IO.File.ReadAllBytes(_package.File.FullName)
            Dim int = Function(at As Long) BitConverter.ToInt32(source, CInt(at))
            ' The summary: name count after the folder name's FString and the package flags, then
            ' the name, export and import count and offset, the depends offset, the GUID and the
            ' generations.
            Dim folderLength = int(12)
            Dim tables = 20L + If(folderLength < 0, -2L * folderLength, folderLength)
            Dim exports = _package.ObjectExports
            Dim oldNameCount = int(tables)
            Dim oldExportCount = int(tables + 8)
            Dim splices As New List(Of Splice)

            Dim nameEnd As Long
            Using reader As New PackageReader(New MemoryStream(source), Nothing)
                reader.BaseStream.Position = int(tables + 4)
                For i = 1 To oldNameCount
                    reader.ReadFString()
                    reader.ReadUInt64()
                Next
                nameEnd = reader.BaseStream.Position
            End Using
            splices.Add(New Splice(nameEnd, nameEnd, Sub(w)
                                                        For i = oldNameCount To _package.Names.Count - 1
                                                            WriteFString(w, _package.Names(i))
                                                            w.Write(_package.NameFlags(i))
                                                        Next
                                                    End Sub))
            splices.Add(New Splice(int(tables + 20), int(tables + 20) + 28L * int(tables + 16), Sub(w) _package.ObjectImports.ToList().ForEach(Sub(x) x.Value.Write(w))))

            Dim textures = _adapter.GetTextures().Cast(Of Texture2DAdapter)().ToArray()
            For Each update In textureUpdates.Values
                Dim mips = update.Data.Mipmaps.ToArray()
                Dim texture = DirectCast(update.Texture, Texture2DAdapter)
                splices.Add(New Splice(texture.MipsStart, texture.MipsEnd, Sub(w)
                                                                              w.Write(mips.Length)
                                                                              For Each mip In mips
                                                                                  Dim data = mip.RawImageData
                                                                                  w.Write(0UI) ' bulk flags: in the package
                                                                                  w.Write(data.Length) ' element count
                                                                                  w.Write(data.Length) ' size on disk
                                                                                  w.Write(CInt(w.BaseStream.Position) + 4)
                                                                                  w.Write(data)
                                                                                  w.Write(CInt(mip.SizeX))
                                                                                  w.Write(CInt(mip.SizeY))
                                                                              Next
                                                                          End Sub))
            Next

            ' Objects whose whole data is written: new ones (at the end) and replaced ones.
            Dim whole As New Dictionary(Of ObjectExport, Splice)
            For Each export In exports.Where(Function(x) Not isDropped(x))
                Dim adapter As ObjectAdapter = Nothing
                If Not objectUpdates.TryGetValue(export, adapter) Then Continue For
                Dim data = adapter.GetData()
                Dim at = export.SerializedData.Offset
                If export.Index >= oldExportCount Then
                    whole(export) = New Splice(source.Length, source.Length, Sub(w) w.Write(data))
                ElseIf adapter.IsReplaced OrElse adapter.IsClassDataChanged(data) Then
                    whole(export) = New Splice(at, at + export.SerializedData.Size, Sub(w) w.Write(data))
                Else
                    splices.Add(New Splice(at, at + adapter.ClassDataOffset, Sub(w) w.Write(data, 0, data.Length - CInt(adapter.SerializedDataSize))))
                End If
            Next
            splices.AddRange(whole.Values)
            For Each export In exports.Take(oldExportCount).Where(Function(x) isDropped(x))
                splices.Add(New Splice(export.SerializedData.Offset, export.SerializedData.Offset + export.SerializedData.Size, Sub(w)
                                                                                                                                 End Sub))
            Next

            ' Each export entry: 68 bytes and its net objects long.
            Dim exportEnd = CLng(int(tables + 12))
            For i = 1 To oldExportCount
                exportEnd += 68 + 4L * int(exportEnd + 44)
            Next
            ' Until the sizes are known (the values written do not change them), positions stay.
            Dim moved As Func(Of Long, Long) = Function(position) position
            Dim placed = Function(export As ObjectExport) As FObjectExport
                             Dim splice As Splice = Nothing
                             If isDropped(export) Then Return export.Value.WithSerialData(0, 0)
                             If whole.TryGetValue(export, splice) AndAlso splice.Start = splice.End Then Return export.Value.WithSerialData(CInt(splice.NewStart), CInt(splice.Size))
                             Dim offset = export.SerializedData.Offset
                             Return export.Value.WithSerialData(CInt(moved(offset)), CInt(moved(offset + export.SerializedData.Size) - moved(offset)))
                         End Function
            splices.Add(New Splice(int(tables + 12), exportEnd, Sub(w) exports.ToList().ForEach(Sub(x) placed(x).Write(w))))

            ' The splices in file order; each one's size is known before the file is written.
            splices = splices.OrderBy(Function(x) x.Start).ToList()
            Dim shift = 0L
            For Each splice In splices
                splice.Size = splice.Measure()
                splice.NewStart = splice.Start + shift
                shift += splice.Size - (splice.End - splice.Start)
            Next
            ' Where a position of the package file lies in the new file.
            moved = Function(position As Long) position + splices.Where(Function(x) x.End <= position).Sum(Function(x) x.Size - (x.End - x.Start))

            Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
                Dim position = 0L
                For Each splice In splices
                    writer.Write(source, CInt(position), CInt(splice.Start - position))
                    splice.Write.Invoke(writer)
                    position = splice.End
                Next
                writer.Write(source, CInt(position), source.Length - CInt(position))

                Dim patchAt = Sub(at As Long, value As Long)
                                  stream.Position = at
                                  writer.Write(CInt(value))
                              End Sub
                Dim patch = Sub(at As Long, value As Long) patchAt(moved(at), value)
                For Each at In {8L, tables + 4, tables + 12, tables + 20, tables + 24}
                    patch(at, moved(int(at)))
                Next
                patch(tables, _package.Names.Count)
                patch(tables + 8, exports.Count)
                patch(tables + 16, _package.ObjectImports.Count)
                ' The last generation's export and name counts.
                If int(tables + 44) > 0 Then
                    Dim generation = tables + 48 + 12L * (int(tables + 44) - 1)
                    patch(generation, exports.Count)
                    patch(generation + 4, _package.Names.Count)
                End If
                For Each texture In textures.Where(Function(x) Not textureUpdates.ContainsKey(x.ExportObject) AndAlso Not isDropped(DirectCast(x.ExportObject, ObjectExport)))
                    Dim splice As Splice = Nothing
                    Dim isReplaced = whole.TryGetValue(DirectCast(texture.ExportObject, ObjectExport), splice) AndAlso texture.IsReplaced
                    For Each mip In texture.Mipmaps.Where(Function(x) x.StorageType = BulkDataStorageType.Local)
                        ' A replaced texture was read from its data alone: its mips' positions are in the data.
                        If isReplaced Then
                            patchAt(splice.NewStart + mip.DataPosition - 4, splice.NewStart + mip.DataPosition)
                        Else
                            patch(mip.DataPosition - 4, moved(mip.OffsetInFile))
                        End If
                    Next
                Next
                System.IO.File.WriteAllBytes(file.FullName, stream.ToArray())
            End Using
        End Sub

        ''' <summary>One byte per character (Latin-1), or UTF-16 for a name that needs it.</summary>
        Friend Shared Sub WriteFString(writer As BinaryWriter, value As String)
            Dim isUnicode = value.Any(Function(x) AscW(x) > 255)
            writer.Write(If(isUnicode, -(value.Length + 1), value.Length + 1))
            writer.Write(If(isUnicode, System.Text.Encoding.Unicode, System.Text.Encoding.GetEncoding(28591)).GetBytes(value & ChrW(0)))
        End Sub

        ''' <summary>A range of the package file (Start to End) replaced by what Write writes.</summary>
        Private NotInheritable Class Splice

            Public Sub New(start As Long, [end] As Long, write As Action(Of BinaryWriter))
                Me.Start = start
                Me.End = [end]
                Me.Write = write
            End Sub

            Public ReadOnly Property Start As Long
            Public ReadOnly Property [End] As Long
            Public ReadOnly Property Write As Action(Of BinaryWriter)
            Public Property Size As Long
            ''' <summary>Where it starts in the new file.</summary>
            Public Property NewStart As Long

            Public Function Measure() As Long
                Return Adapters.Objects.Properties.FObjectPropertyAdapterBase.ToBytes(Write).Length
            End Function
        End Class

    End Class
End Namespace
