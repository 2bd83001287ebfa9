' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports UPK.Utils.Core

Namespace IO.Readers
    ''' <summary>
    ''' Reads the little-endian values of a package: FStrings and names (resolved through the
    ''' package's name table) on top of the plain values of BinaryReader.
    ''' </summary>
    Public Class PackageReader
        Inherits BinaryReader

        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
        Private ReadOnly _names As IReadOnlyList(Of String)

        ''' <param name="names">The name table; Nothing while it is not read yet (ReadName then throws).</param>
        Public Sub New(stream As Stream, names As IReadOnlyList(Of String))
            MyBase.New(stream)
            _names = names
        End Sub

        ''' <summary>
        ''' Int32 length counting the final NUL, then the bytes; a negative length counts UTF-16 characters.
        ''' </summary>
        Public Function ReadFString() As String
            Dim length = ReadInt32()
            If length = 0 Then Return String.Empty
            Dim isUnicode = length < 0
            Dim byteCount = If(isUnicode, -CLng(length) * 2, length)
            Dim bytes = ReadExactly(byteCount)
            If isUnicode Then Return Encoding.Unicode.GetString(bytes, 0, bytes.Length - 2)
            Return Latin1.GetString(bytes, 0, bytes.Length - 1)
        End Function

        ''' <summary>
        ''' A NameRef (Int32 index, Int32 number) as text: the name, with _(number - 1) appended when number > 0.
        ''' </summary>
        Public Function ReadName() As String
            Dim index = ReadInt32()
            Dim number = ReadInt32()
            If _names Is Nothing OrElse index < 0 OrElse index >= _names.Count Then
                Throw New InvalidDataException($"Name index {index} at offset {BaseStream.Position - 8} is outside the name table.")
            End If
            If number > 0 Then Return $"{_names(index)}_{number - 1}"
            Return _names(index)
        End Function

        ''' <summary>A NameRef as it is stored: the name index and the number (the suffix).</summary>
        Public Overridable Function ReadNameIndex() As UNameIndex
            Return New UNameIndex With {.NameIndex = ReadInt32(), .Suffix = ReadInt32()}
        End Function

        ''' <summary>An object index: &gt;0 export index + 1, &lt;0 -(import index + 1), 0 none.</summary>
        Public Overridable Function ReadObjectIndex() As Integer
            Return ReadInt32()
        End Function

        ''' <summary>A reader of the same kind over bytes read from this one (a property's value).</summary>
        Friend Overridable Function CreateReader(bytes As Byte()) As PackageReader
            Return New PackageReader(New MemoryStream(bytes), _names)
        End Function

        ''' <summary>Moves past count bytes, which must all be in the stream.</summary>
        Public Sub Skip(count As Long)
            If count < 0 OrElse BaseStream.Position + count > BaseStream.Length Then
                Throw New EndOfStreamException($"Cannot skip {count} bytes at offset {BaseStream.Position}.")
            End If
            BaseStream.Seek(count, SeekOrigin.Current)
        End Sub

        Private Function ReadExactly(count As Long) As Byte()
            If count > BaseStream.Length - BaseStream.Position Then
                Throw New EndOfStreamException($"Cannot read {count} bytes at offset {BaseStream.Position}.")
            End If
            Return ReadBytes(CInt(count))
        End Function

    End Class
End Namespace
