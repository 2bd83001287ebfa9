' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Packages
    ''' <summary>
    ''' A package file in the plain (uncompressed) layout: ReadHeader reads its summary, name,
    ''' import and export tables; object data is read later through CreateDataReader.
    ''' </summary>
    Public Class UPKPackage

        Private _names As List(Of String)
        Private _imports As List(Of ObjectImport)
        Private _exports As List(Of ObjectExport)

        Private Sub New(file As FileInfo, packageFolder As IPackageFolder)
            Me.File = file
            Me.PackageFolder = packageFolder
        End Sub

        Public ReadOnly Property File As FileInfo
        ''' <summary>May be Nothing for a package outside any game.</summary>
        Public ReadOnly Property PackageFolder As IPackageFolder
        ''' <summary>None until ReadHeader has read the summary.</summary>
        Public ReadOnly Property CompressionFlag As CompressionFlag
        ''' <summary>Nothing until ReadHeader has succeeded.</summary>
        Public ReadOnly Property Profile As IPackageProfile

        Public ReadOnly Property IsCompressed As Boolean
            Get
                Return CompressionFlag <> CompressionFlag.None
            End Get
        End Property

        ''' <summary>Always False: the layout has no fully compressed form.</summary>
        Public ReadOnly Property IsFullyCompressed As Boolean
            Get
                Return False
            End Get
        End Property

        Friend ReadOnly Property Names As IReadOnlyList(Of String)
            Get
                Return _names
            End Get
        End Property

        ''' <summary>The flags of each name, in the order of Names.</summary>
        Friend ReadOnly Property NameFlags As New List(Of ULong)
        Friend ReadOnly Property NameTable As NameTable

        Friend ReadOnly Property ObjectImports As IReadOnlyList(Of ObjectImport)
            Get
                Return _imports
            End Get
        End Property

        Friend ReadOnly Property ObjectExports As IReadOnlyList(Of ObjectExport)
            Get
                Return _exports
            End Get
        End Property

        ''' <summary>
        ''' Reads only the tag and the two versions, so a file damaged further on is still identified.
        ''' </summary>
        Public Shared Function ReadPackageId(file As FileInfo) As PackageId
            If file Is Nothing Then Throw New ArgumentNullException(NameOf(file))

            Using reader As New PackageReader(file.OpenRead(), Nothing)
                If reader.BaseStream.Length < 8 Then Throw New InvalidPackageSignatureException($"The file is too short for a package ({reader.BaseStream.Length} bytes).")
                Dim tag = reader.ReadUInt32()
                If tag <> PackageSummary.Tag Then Throw New InvalidPackageSignatureException($"Wrong tag 0x{tag:X8}.")
                Return New PackageId(reader.ReadUInt16(), reader.ReadUInt16())
            End Using
        End Function

        ''' <summary>Makes the package object; nothing is read until ReadHeader.</summary>
        Public Shared Function GetPackage(file As FileInfo, packageFolder As IPackageFolder) As UPKPackage
            If file Is Nothing Then Throw New ArgumentNullException(NameOf(file))
            Return New UPKPackage(file, packageFolder)
        End Function

        ''' <summary>
        ''' Reads the summary and the tables. CompressionFlag is set first: the summary's flags, or
        ''' compressionFlag when the summary lists compressed chunks without naming a compression.
        ''' A compressed package then throws NotSupportedException.
        ''' </summary>
        Public Sub ReadHeader(platform As Platforms, compressionFlag As CompressionFlag)
            Dim summary As PackageSummary
            Dim names As String()
            Using reader = CreateReader(0, Nothing)
                summary = PackageSummary.Read(reader)

                If summary.CompressionFlags <> 0 Then
                    _CompressionFlag = CType(summary.CompressionFlags, CompressionFlag)
                ElseIf summary.CompressedChunkCount <> 0 Then
                    _CompressionFlag = compressionFlag
                End If
                If summary.CompressionFlags <> 0 OrElse summary.CompressedChunkCount <> 0 Then
                    Throw New NotSupportedException($"Compressed packages are not supported (compression {_CompressionFlag}, {summary.CompressedChunkCount} compressed chunks).")
                End If
                summary.CheckTables(reader)

                reader.BaseStream.Position = summary.NameOffset
                names = New String(summary.NameCount - 1) {}
                NameFlags.Clear()
                For i = 0 To names.Length - 1
                    names(i) = reader.ReadFString()
                    NameFlags.Add(reader.ReadUInt64())
                Next

                _names = names.ToList()
                _NameTable = New NameTable(_names)
                _imports = ReadImports(reader, summary)
                _exports = ReadExports(reader, summary)
            End Using
            ResolveExports()
            _Profile = New PackageProfile(summary, platform)
        End Sub

        ''' <summary>A reader over the package file, at offset; the header must have been read.</summary>
        Public Function CreateDataReader(offset As Long) As PackageReader
            If _names Is Nothing Then Throw New InvalidOperationException("The package header is not read.")
            Return CreateReader(offset, _names)
        End Function

        ''' <summary>The name of the object at an object index: &gt;0 export index - 1, &lt;0 import -index - 1.</summary>
        Private Function GetObjectName(index As Integer) As String
            Dim name = GetObjectReferenceString(index, False)
            If name Is Nothing Then Throw New InvalidDataException($"Object index {index} is outside the import and export tables.")
            Return name
        End Function

        ''' <summary>
        ''' The path name (or with isPathName False the name) of the export or import at an object
        ''' index, "None" for 0, Nothing for an index outside the tables.
        ''' </summary>
        Friend Function GetObjectReferenceString(index As Integer, Optional isPathName As Boolean = True) As String
            If index = 0 Then Return "None"
            If index > 0 AndAlso index <= _exports.Count Then Return If(isPathName, _exports(index - 1).ObjectId?.ToString(), _exports(index - 1).ObjectName.ToString())
            If index < 0 AndAlso -index <= _imports.Count Then Return _imports(-index - 1).Name
            Return Nothing
        End Function

        Private Function CreateReader(offset As Long, names As IReadOnlyList(Of String)) As PackageReader
            Dim stream As New FileStream(File.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
            stream.Position = offset
            Return New PackageReader(stream, names)
        End Function

        Private Function ReadImports(reader As PackageReader, summary As PackageSummary) As List(Of ObjectImport)
            reader.BaseStream.Position = summary.ImportOffset
            Dim result As New List(Of ObjectImport)
            For i = 0 To summary.ImportCount - 1
                Dim value = FObjectImport.Read(reader)
                For Each name In {value.PackageName, value.TypeName, value.Name}
                    If Not _NameTable.HasIndex(name.NameIndex) Then Throw New InvalidDataException($"Name index {name.NameIndex} of import {i} is outside the name table.")
                Next
                result.Add(New ObjectImport(Me, value))
            Next
            Return result
        End Function

        Private Function ReadExports(reader As PackageReader, summary As PackageSummary) As List(Of ObjectExport)
            reader.BaseStream.Position = summary.ExportOffset
            Dim result As New List(Of ObjectExport)
            For i = 0 To summary.ExportCount - 1
                Dim value = FObjectExport.Read(reader)
                Dim size = value.SerialSize
                Dim offset = value.SerialOffset
                If Not _NameTable.HasIndex(value.ObjectName.NameIndex) Then Throw New InvalidDataException($"Name index {value.ObjectName.NameIndex} of export {i} is outside the name table.")
                If size < 0 OrElse offset < 0 OrElse offset > reader.BaseStream.Length - size Then
                    Throw New InvalidDataException($"The data of export {i} ({New NameAdapter(_NameTable, value.ObjectName)}: offset {offset}, size {size}) does not fit in the file.")
                End If
                result.Add(New ObjectExport(Me, value) With {.Index = i})
            Next
            Return result
        End Function

        ''' <summary>
        ''' Gives each export its class name and its path name (outers joined by dots); again after
        ''' each change of the tables.
        ''' </summary>
        Friend Sub ResolveExports()
            For Each export In _exports
                Resolve(export)
            Next
        End Sub

        ''' <summary>Gives an export, in the table or not yet, its class name and path name.</summary>
        Friend Sub Resolve(export As ObjectExport)
            export.ClassName = If(export.ClassIndex = 0, "Class", GetObjectName(export.ClassIndex))
            Dim path As New List(Of String) From {export.ObjectName.ToString()}
            Dim outer = export.OuterIndex
            While outer <> 0
                If path.Count > _exports.Count + _imports.Count Then Throw New InvalidDataException($"The outers of {export.ObjectName} form a loop.")
                path.Insert(0, GetObjectName(outer))
                outer = If(outer > 0, _exports(outer - 1).OuterIndex, _imports(-outer - 1).OuterIndex)
            End While
            export.ObjectId = New ObjectId(String.Join(".", path))
        End Sub

    End Class
End Namespace
