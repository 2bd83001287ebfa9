Imports System.Collections.Generic
Imports System.IO
Imports System.Text

''' <summary>
''' Writes test packages in the plain layout of DESIGN.md: a name table, imports for Core, the
''' Texture2D class and other packages, Texture2D exports with a Format property and two mips
''' stored in the package or in a separate file, and mesh exports.
''' </summary>
Friend Class PackageBuilder

    Private ReadOnly _names As New List(Of String)
    Private ReadOnly _textures As New List(Of (Name As String, Format As String, SeparateOffset As Integer, TFCName As String))
    Private ReadOnly _packages As New List(Of String)
    Private ReadOnly _meshes As New List(Of (Name As String, IsSkeletal As Boolean, Triangles As Integer))

    ''' <summary>Written as the summary's compression flags (0 = uncompressed).</summary>
    Public Property CompressionFlags As UInteger

    ''' <summary>When above 0, the file is cut to this many bytes.</summary>
    Public Property TruncateAt As Integer

    ''' <param name="separateOffset">From 0 up, the mips lie at that offset in a separate file: the TFC tfcName, or without one another package.</param>
    Public Function AddTexture(name As String, format As String, Optional separateOffset As Integer = -1, Optional tfcName As String = Nothing) As PackageBuilder
        _textures.Add((name, format, separateOffset, tfcName))
        Return Me
    End Function

    ''' <summary>Adds a top-level import of another package.</summary>
    Public Function AddImport(packageName As String) As PackageBuilder
        _packages.Add(packageName)
        Return Me
    End Function

    ''' <summary>Adds a StaticMesh or SkeletalMesh export (see WriteMesh); its section claims triangles.</summary>
    Public Function AddMesh(name As String, isSkeletal As Boolean, Optional triangles As Integer = 2) As PackageBuilder
        _meshes.Add((name, isSkeletal, triangles))
        Return Me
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

        For Each name In New String() {"StaticMesh", "SkeletalMesh", "Root", "Spine"}.Concat(_meshes.Select(Function(x) x.Name))
            NameIndex(name)
        Next

        Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
            ' Summary; the offsets are written again once known.
            writer.Write(&H9E2A83C1UI)
            writer.Write(CUShort(868))
            writer.Write(CUShort(0))
            writer.Write(0) ' header size
            WriteFString(writer, "None")
            writer.Write(0UI) ' package flags
            Dim tablesAt = stream.Position
            writer.Write(New Byte(6 * 4 - 1) {}) ' name, export, import count + offset
            writer.Write(0) ' depends offset
            writer.Write(New Byte(15) {}) ' GUID
            writer.Write(1) ' one generation
            writer.Write(_textures.Count + _meshes.Count)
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
            _packages.ForEach(Sub(x) WriteImport(writer, "Core", "Package", 0, x))
            WriteImport(writer, "Core", "Class", -1, "StaticMesh") ' -3 - package count
            WriteImport(writer, "Core", "Class", -1, "SkeletalMesh") ' -4 - package count

            Dim serialData As New List(Of (Offset As Integer, Size As Integer))
            For Each texture In _textures
                Dim offset = CInt(stream.Position)
                WriteTexture(writer, texture.Format, texture.SeparateOffset, texture.TFCName)
                serialData.Add((offset, CInt(stream.Position) - offset))
            Next
            For Each mesh In _meshes
                Dim offset = CInt(stream.Position)
                WriteMesh(writer, mesh.IsSkeletal, mesh.Triangles)
                serialData.Add((offset, CInt(stream.Position) - offset))
            Next

            Dim exportOffset = CInt(stream.Position)
            For i = 0 To serialData.Count - 1
                Dim mesh = If(i < _textures.Count, Nothing, _meshes(i - _textures.Count))
                writer.Write(If(i < _textures.Count, -2, If(mesh.IsSkeletal, -4, -3) - _packages.Count)) ' class import
                writer.Write(0) ' super
                writer.Write(0) ' outer
                WriteName(writer, If(i < _textures.Count, _textures(i).Name, mesh.Name))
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
            For Each value In {_names.Count, nameOffset, serialData.Count, exportOffset, 4 + _packages.Count, importOffset}
                writer.Write(value)
            Next

            Dim bytes = stream.ToArray()
            If TruncateAt > 0 Then Array.Resize(bytes, TruncateAt)
            IO.File.WriteAllBytes(file.FullName, bytes)
        End Using
    End Sub

    ''' <summary>Net index, the Format property, None, then an 8x8 and a 4x4 mip with their bytes.</summary>
    Private Sub WriteTexture(writer As BinaryWriter, format As String, separateOffset As Integer, tfcName As String)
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
            Dim data = New Byte(size * size \ 2 - 1) {}
            writer.Write(If(separateOffset >= 0, 1UI, 0UI)) ' bulk flags: in a separate file or in the package
            writer.Write(data.Length)
            writer.Write(data.Length)
            writer.Write(If(separateOffset >= 0, separateOffset, CInt(writer.BaseStream.Position) + 4))
            If separateOffset < 0 Then writer.Write(data)
            writer.Write(size)
            writer.Write(size)
        Next
    End Sub

    ''' <summary>
    ''' Net index, None, one LOD: a unit quad (two triangles, one UV set) in one section without
    ''' material; a skeletal mesh then has the bones Root and Spine (its child).
    ''' </summary>
    Private Sub WriteMesh(writer As BinaryWriter, isSkeletal As Boolean, triangles As Integer)
        writer.Write(0) ' net index
        WriteName(writer, "None")
        For Each value In {1, 1, 0, 0, triangles, 1, 4} ' LODs, sections, material, first index, triangles, UV sets, vertices
            writer.Write(value)
        Next
        For Each corner In {(0F, 0F), (1F, 0F), (1F, 1F), (0F, 1F)}
            For Each value In {corner.Item1, corner.Item2, 0F, 0F, 0F, 1F, corner.Item1, corner.Item2} ' position, normal, UV
                writer.Write(value)
            Next
        Next
        writer.Write(6)
        For Each index In {0UI, 1UI, 2UI, 0UI, 2UI, 3UI}
            writer.Write(index)
        Next
        If Not isSkeletal Then Return
        writer.Write(2)
        For Each bone In {("Root", -1), ("Spine", 0)}
            WriteName(writer, bone.Item1)
            writer.Write(New Byte(27) {}) ' orientation, position
            writer.Write(bone.Item2)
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
