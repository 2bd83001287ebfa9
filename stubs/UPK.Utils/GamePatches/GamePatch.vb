' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters.Updaters
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers

Namespace GamePatches
    ''' <summary>
    ''' The edits of packages, saved apart from them so that they can be loaded again into the
    ''' packages as they were (see README.md for the file's form).
    ''' </summary>
    Public Class GamePatch

        Public ReadOnly Property Entries As New List(Of PackagePatchEntry)

        Public Shared Function Read(file As FileInfo) As GamePatch
            If file Is Nothing Then Throw New ArgumentNullException(NameOf(file))
            Dim result As New GamePatch()
            Using reader As New PackageReader(file.OpenRead(), Nothing)
                For i = 1 To reader.ReadInt32()
                    Dim packageName = reader.ReadFString()
                    Dim nameCount = reader.ReadInt32()
                    Dim names = Enumerable.Range(0, reader.ReadInt32()).Select(Function(x) reader.ReadFString()).ToArray()
                    Dim importCount = reader.ReadInt32()
                    Dim importEntries = Enumerable.Range(0, reader.ReadInt32()).Select(Function(x) New TableEntryUpdate(Of FObjectImport)(reader.ReadInt32(), FObjectImport.Read(reader), reader.ReadBoolean())).ToArray()
                    Dim exportCount = reader.ReadInt32()
                    Dim objects = Enumerable.Range(0, reader.ReadInt32()).Select(Function(x) New ObjectUpdate(reader.ReadInt32(), FObjectExport.Read(reader), reader.ReadBytes(reader.ReadInt32()))).ToArray()
                    result.Entries.Add(New PackagePatchEntry(packageName, nameCount, names, New TableUpdate(Of FObjectImport)(importCount, importEntries), exportCount, objects))
                Next
                If reader.BaseStream.Position <> reader.BaseStream.Length Then Throw New InvalidDataException($"{file.Name} has data after its entries.")
            End Using
            Return result
        End Function

        Public Sub Write(file As FileInfo)
            If file Is Nothing Then Throw New ArgumentNullException(NameOf(file))
            Using writer As New BinaryWriter(file.Create())
                writer.Write(Entries.Count)
                For Each entry In Entries
                    PackageUpdater.WriteFString(writer, entry.PackageName)
                    writer.Write(entry.OriginalNameCount)
                    writer.Write(entry.Names.Length)
                    For Each name In entry.Names
                        PackageUpdater.WriteFString(writer, name)
                    Next
                    writer.Write(entry.Imports.RemovedEntryCount)
                    writer.Write(entry.Imports.Entries.Count())
                    For Each import In entry.Imports.Entries
                        writer.Write(import.Index)
                        import.Value.Write(writer)
                        writer.Write(import.IsNew)
                    Next
                    writer.Write(entry.OriginalExportCount)
                    writer.Write(entry.Objects.Length)
                    For Each update In entry.Objects
                        writer.Write(update.ObjectExportIndex)
                        update.Export.Write(writer)
                        writer.Write(update.Data.Length)
                        writer.Write(update.Data)
                    Next
                Next
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' The edits of one package: the names it gets after the ones it had, its import table's
    ''' update, and its objects' updates after the exports it had.
    ''' </summary>
    Public Class PackagePatchEntry

        Public Sub New(packageName As String, originalNameCount As Integer, names As String(), [imports] As TableUpdate(Of FObjectImport), originalExportCount As Integer, objects As ObjectUpdate())
            If packageName Is Nothing Then Throw New ArgumentNullException(NameOf(packageName))
            If names Is Nothing Then Throw New ArgumentNullException(NameOf(names))
            If [imports] Is Nothing Then Throw New ArgumentNullException(NameOf([imports]))
            If objects Is Nothing Then Throw New ArgumentNullException(NameOf(objects))
            Me.PackageName = packageName
            Me.OriginalNameCount = originalNameCount
            Me.Names = names
            Me.Imports = [imports]
            Me.OriginalExportCount = originalExportCount
            Me.Objects = objects
        End Sub

        ''' <summary>The package's file path below its package folder.</summary>
        Public ReadOnly Property PackageName As String
        Public ReadOnly Property OriginalNameCount As Integer
        Public ReadOnly Property Names As String()
        Public ReadOnly Property [Imports] As TableUpdate(Of FObjectImport)
        Public ReadOnly Property OriginalExportCount As Integer
        Public ReadOnly Property Objects As ObjectUpdate()
    End Class
End Namespace
