Imports System.Collections.Generic
Imports System.IO
Imports System.Text

''' <summary>
''' Writes test packages in the plain layout of DESIGN.md: a name table, imports for Core, the
''' Texture2D class and other packages, and Texture2D exports with a Format property and two mips
''' stored in the package or in a separate file.
''' </summary>
Friend Class PackageBuilder

    Private ReadOnly _names As New List(Of String)
    Private ReadOnly _textures As New List(Of (Name As String, Format As String, SeparateOffset As Integer, TFCName As String))
    Private ReadOnly _packages As New List(Of String)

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
            writer.Write(_textures.Count)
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

            Dim serialData As New List(Of (Offset As Integer, Size As Integer))
            For Each texture In _textures
                Dim offset = CInt(stream.Position)
                WriteTexture(writer, texture.Format, texture.SeparateOffset, texture.TFCName)
                serialData.Add((offset, CInt(stream.Position) - offset))
            Next

            Dim exportOffset = CInt(stream.Position)
            For i = 0 To _textures.Count - 1
                writer.Write(-2) ' class: the Texture2D import
                writer.Write(0) ' super
                writer.Write(0) ' outer
                WriteName(writer, _textures(i).Name)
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
            For Each value In {_names.Count, nameOffset, _textures.Count, exportOffset, 2 + _packages.Count, importOffset}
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
