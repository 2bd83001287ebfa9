Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text

''' <summary>
''' Writes test packages in the plain layout of the UPK.Utils stand-in (stubs/UPK.Utils/README.md): a
''' name table, imports for Core, the Texture2D class and other packages, and Texture2D exports with a
''' Format property and two mips, filled with one byte value, stored in the package or in a separate
''' file; then objects of other classes (one class import each) with the data a test gives.
''' </summary>
Friend Class PackageBuilder

    Private ReadOnly _names As New List(Of String)
    Private ReadOnly _textures As New List(Of (Name As String, Format As String, Fill As Byte, TFCName As String, SeparateOffset As Integer))
    Private ReadOnly _packages As New List(Of String)
    Private ReadOnly _objects As New List(Of (Name As String, ClassName As String, Data As Byte(), Outer As String))

    Public Property FileVersion As UShort = 868

    ''' <summary>Written as the summary's compression flags (0 = uncompressed).</summary>
    Public Property CompressionFlags As UInteger

    ''' <summary>When above 0, the file is cut to this many bytes.</summary>
    Public Property TruncateAt As Integer

    ''' <param name="tfcName">The mips lie in that TFC, at separateOffset or 0.</param>
    ''' <param name="separateOffset">From 0 up, the mips lie at that offset in a separate file: the TFC tfcName, or without one another package.</param>
    Public Function AddTexture(name As String, format As String, Optional fill As Byte = 0, Optional tfcName As String = Nothing, Optional separateOffset As Integer = -1) As PackageBuilder
        If tfcName IsNot Nothing Then separateOffset = Math.Max(separateOffset, 0)
        _textures.Add((name, format, fill, tfcName, separateOffset))
        Return Me
    End Function

    ''' <summary>Adds a top-level import of another package.</summary>
    Public Function AddImport(packageName As String) As PackageBuilder
        _packages.Add(packageName)
        Return Me
    End Function

    ''' <summary>An export after the textures (export index = textures + position + 1), inside the export named outer; its data is net index 0, then data.</summary>
    Public Function AddObject(name As String, className As String, data As Byte(), Optional outer As String = Nothing) As PackageBuilder
        _objects.Add((name, className, data, outer))
        Return Me
    End Function

    ''' <summary>
    ''' A StaticMesh or SkeletalMesh object: no properties, one LOD, a unit quad (two triangles, one
    ''' UV set) in one section without material that claims triangles; a skeletal mesh then has the
    ''' bones Root and Spine (its child).
    ''' </summary>
    Public Function AddMesh(name As String, isSkeletal As Boolean, Optional triangles As Integer = 2) As PackageBuilder
        Dim values As New List(Of Byte())
        values.AddRange(New Integer() {1, 1, 0, 0, triangles, 1, 4}.Select(Function(x) BitConverter.GetBytes(x))) ' LODs, sections, material, first index, triangles, UV sets, vertices
        For Each corner In {(0F, 0F), (1F, 0F), (1F, 1F), (0F, 1F)}
            values.AddRange(New Single() {corner.Item1, corner.Item2, 0F, 0F, 0F, 1F, corner.Item1, corner.Item2}.Select(Function(x) BitConverter.GetBytes(x))) ' position, normal, UV
        Next
        values.AddRange(New Integer() {6, 0, 1, 2, 0, 2, 3}.Select(Function(x) BitConverter.GetBytes(x))) ' indices
        If isSkeletal Then
            values.Add(BitConverter.GetBytes(2))
            For Each bone In {("Root", -1), ("Spine", 0)}
                values.AddRange({NameRef(bone.Item1), New Byte(27) {}, BitConverter.GetBytes(bone.Item2)}) ' name, orientation, position, parent
            Next
        End If
        Return AddObject(name, If(isSkeletal, "SkeletalMesh", "StaticMesh"), Properties().Concat(values.SelectMany(Function(x) x)).ToArray())
    End Function

    ''' <summary>A property tag and its value; extra is the struct or enum name, or a bool's bytes.</summary>
    Public Function Tag(name As String, type As String, value As Byte(), Optional extra As Object = Nothing) As Byte()
        Dim header = NameRef(name).Concat(NameRef(type)).Concat(BitConverter.GetBytes(value.Length)).Concat(BitConverter.GetBytes(0))
        Return header.Concat(If(TypeOf extra Is String, NameRef(CStr(extra)), If(CType(extra, Byte()), {}))).Concat(value).ToArray()
    End Function

    ''' <summary>The tags, then None.</summary>
    Public Function Properties(ParamArray tags As Byte()()) As Byte()
        Return tags.SelectMany(Function(x) x).Concat(NameRef("None")).ToArray()
    End Function

    Public Function NameRef(name As String, Optional number As Integer = 0) As Byte()
        Return BitConverter.GetBytes(NameIndex(name)).Concat(BitConverter.GetBytes(number)).ToArray()
    End Function

    Public Sub Write(file As FileInfo)
        For Each name In {"None", "Core", "Package", "Class", "Texture2D", "Format", "ByteProperty", "EPixelFormat", "TextureFileCacheName", "NameProperty"}
            NameIndex(name)
        Next
        _packages.ForEach(Sub(x) NameIndex(x))
        For Each texture In _textures
            NameIndex(texture.Name)
            NameIndex(texture.Format)
            If texture.TFCName IsNot Nothing Then NameIndex(texture.TFCName)
        Next
        Dim classes = _objects.Select(Function(x) x.ClassName).Distinct().ToList()
        For Each name In _objects.Select(Function(x) x.Name).Concat(classes)
            NameIndex(name)
        Next

        Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
            ' Summary; the offsets are written again once known.
            writer.Write(&H9E2A83C1UI)
            writer.Write(FileVersion)
            writer.Write(CUShort(0))
            writer.Write(0) ' header size
            WriteFString(writer, "None")
            writer.Write(0UI) ' package flags
            Dim tablesAt = stream.Position
            writer.Write(New Byte(6 * 4 - 1) {}) ' name, export, import count + offset
            writer.Write(0) ' depends offset
            writer.Write(New Byte(15) {}) ' GUID
            writer.Write(1) ' one generation
            writer.Write(_textures.Count + _objects.Count)
            writer.Write(_names.Count)
            writer.Write(0)
            writer.Write(0) ' engine version
            writer.Write(0) ' cooker version
            writer.Write(CompressionFlags)
            writer.Write(0) ' compressed chunk count

            Dim nameOffset = CInt(stream.Position)
            For Each name In _names
                WriteFString(writer, name)
                writer.Write(0UL)
            Next

            Dim importOffset = CInt(stream.Position)
            WriteImport(writer, "Core", "Package", 0, "Core") ' -1
            WriteImport(writer, "Core", "Class", -1, "Texture2D") ' -2
            For Each className In classes
                WriteImport(writer, "Core", "Class", -1, className) ' -3 ...
            Next
            _packages.ForEach(Sub(x) WriteImport(writer, "Core", "Package", 0, x))

            Dim serialData As New List(Of (Offset As Integer, Size As Integer))
            For Each texture In _textures
                Dim offset = CInt(stream.Position)
                WriteTexture(writer, texture.Format, texture.Fill, texture.SeparateOffset, texture.TFCName)
                serialData.Add((offset, CInt(stream.Position) - offset))
            Next
            For Each item In _objects
                serialData.Add((CInt(stream.Position), item.Data.Length + 4))
                writer.Write(0) ' net index
                writer.Write(item.Data)
            Next

            Dim exportOffset = CInt(stream.Position)
            Dim exports = _textures.Select(Function(x) (x.Name, -2)).Concat(_objects.Select(Function(x) (x.Name, -3 - classes.IndexOf(x.ClassName)))).ToList()
            For i = 0 To exports.Count - 1
                writer.Write(exports(i).Item2) ' class: its import
                writer.Write(0) ' super
                writer.Write(If(i < _textures.Count OrElse _objects(i - _textures.Count).Outer Is Nothing, 0, 1 + exports.FindIndex(Function(x) x.Name = _objects(i - _textures.Count).Outer))) ' outer: an export named
                WriteName(writer, exports(i).Name)
                writer.Write(0) ' archetype
                writer.Write(0UL) ' object flags
                writer.Write(serialData(i).Size)
                writer.Write(serialData(i).Offset)
                writer.Write(0) ' export flags
                writer.Write(0) ' net objects
                writer.Write(New Byte(15) {}) ' GUID
                writer.Write(0UI) ' package flags
            Next

            stream.Position = tablesAt
            For Each value In {_names.Count, nameOffset, exports.Count, exportOffset, 2 + classes.Count + _packages.Count, importOffset}
                writer.Write(value)
            Next

            Dim bytes = stream.ToArray()
            If TruncateAt > 0 Then Array.Resize(bytes, TruncateAt)
            IO.File.WriteAllBytes(file.FullName, bytes)
        End Using
    End Sub

    ''' <summary>Net index, the Format (and TextureFileCacheName) property, None, then an 8x8 and a 4x4 mip.</summary>
    Private Sub WriteTexture(writer As BinaryWriter, format As String, fill As Byte, separateOffset As Integer, tfcName As String)
        writer.Write(0) ' net index
        WriteName(writer, "Format")
        WriteName(writer, "ByteProperty")
        writer.Write(8) ' size
        writer.Write(0) ' array index
        WriteName(writer, "EPixelFormat")
        WriteName(writer, format)
        If tfcName IsNot Nothing Then
            WriteName(writer, "TextureFileCacheName")
            WriteName(writer, "NameProperty")
            writer.Write(8)
            writer.Write(0)
            WriteName(writer, tfcName)
        End If
        WriteName(writer, "None")

        writer.Write(2)
        For Each size In {8, 4}
            Dim data = Enumerable.Repeat(fill, size * size \ 2).ToArray()
            writer.Write(If(separateOffset >= 0, 1UI, 0UI)) ' bulk flags: in a separate file or in the package
            writer.Write(data.Length)
            writer.Write(data.Length)
            writer.Write(If(separateOffset >= 0, separateOffset, CInt(writer.BaseStream.Position) + 4))
            If separateOffset < 0 Then writer.Write(data)
            writer.Write(size)
            writer.Write(size)
        Next
    End Sub

    Private Sub WriteImport(writer As BinaryWriter, classPackage As String, className As String, outer As Integer, name As String)
        WriteName(writer, classPackage)
        WriteName(writer, className)
        writer.Write(outer)
        WriteName(writer, name)
    End Sub

    Private Sub WriteName(writer As BinaryWriter, name As String)
        writer.Write(NameIndex(name))
        writer.Write(0)
    End Sub

    Private Function NameIndex(name As String) As Integer
        Dim index = _names.IndexOf(name)
        If index >= 0 Then Return index
        _names.Add(name)
        Return _names.Count - 1
    End Function

    Private Shared Sub WriteFString(writer As BinaryWriter, value As String)
        writer.Write(value.Length + 1)
        writer.Write(Encoding.ASCII.GetBytes(value))
        writer.Write(CByte(0))
    End Sub

End Class
