' Stands in for the maker's UPK.Utils library.
Imports System.IO
Imports UPK.Utils.IO.Readers

Namespace Packages
    ''' <summary>
    ''' The summary at the start of a package: its versions, where its tables are, its compression.
    ''' </summary>
    Public Class PackageSummary

        Friend Const Tag As UInteger = &H9E2A83C1UI

        Private Sub New()
        End Sub

        Friend Property FileVersion As UShort
        Friend Property LicenseeVersion As UShort
        Friend Property NameCount As Integer
        Friend Property NameOffset As Integer
        Friend Property ExportCount As Integer
        Friend Property ExportOffset As Integer
        Friend Property ImportCount As Integer
        Friend Property ImportOffset As Integer
        Friend Property CompressionFlags As UInteger
        Friend Property CompressedChunkCount As Integer
        ''' <summary>Always False: the plain layout has no bulk data table.</summary>
        Public ReadOnly Property HasBulkDataTable As Boolean

        ''' <summary>Reads the summary from the start of the reader's stream.</summary>
        Friend Shared Function Read(reader As PackageReader) As PackageSummary
            reader.BaseStream.Position = 0
            Dim tagRead = reader.ReadUInt32()
            If tagRead <> Tag Then Throw New InvalidPackageSignatureException($"Wrong tag 0x{tagRead:X8}.")

            Dim summary As New PackageSummary With {
                .FileVersion = reader.ReadUInt16(),
                .LicenseeVersion = reader.ReadUInt16()
            }
            reader.ReadInt32() ' header size
            reader.ReadFString() ' folder name
            reader.ReadUInt32() ' package flags
            summary.NameCount = reader.ReadInt32()
            summary.NameOffset = reader.ReadInt32()
            summary.ExportCount = reader.ReadInt32()
            summary.ExportOffset = reader.ReadInt32()
            summary.ImportCount = reader.ReadInt32()
            summary.ImportOffset = reader.ReadInt32()
            reader.ReadInt32() ' depends offset
            reader.Skip(16) ' GUID
            Dim generationCount = reader.ReadInt32()
            CheckTable(reader, "generation", generationCount, CInt(reader.BaseStream.Position))
            reader.Skip(generationCount * 12L)
            reader.ReadInt32() ' engine version
            reader.ReadInt32() ' cooker version
            summary.CompressionFlags = reader.ReadUInt32()
            summary.CompressedChunkCount = reader.ReadInt32()
            Return summary
        End Function

        ''' <summary>Checks that the name, export and import tables fit in the reader's stream.</summary>
        Friend Sub CheckTables(reader As PackageReader)
            CheckTable(reader, "name", NameCount, NameOffset)
            CheckTable(reader, "export", ExportCount, ExportOffset)
            CheckTable(reader, "import", ImportCount, ImportOffset)
        End Sub

        ''' <summary>A table must have a count and offset that fit in the file (each entry takes at least one byte).</summary>
        Private Shared Sub CheckTable(reader As PackageReader, table As String, count As Integer, offset As Integer)
            Dim length = reader.BaseStream.Length
            If count < 0 OrElse offset < 0 OrElse offset > length OrElse count > length - offset Then
                Throw New InvalidDataException($"The {table} table (count {count}, offset {offset}) does not fit in the file ({length} bytes).")
            End If
        End Sub

    End Class
End Namespace
