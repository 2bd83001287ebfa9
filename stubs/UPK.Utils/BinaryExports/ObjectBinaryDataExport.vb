' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Compressions
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages
Imports UPK.Utils.PackageProfiles

Namespace BinaryExports
    ''' <summary>
    ''' An object's data exported to a file, to be imported into another package: a package in the
    ''' plain layout holding the tables of the object's package and the data of that object
    ''' only (the other exports without data), then Int32 the object's export index and Int32 the
    ''' platform. The name and object indexes in the data are those of the tables in the file.
    ''' </summary>
    Public Class ObjectBinaryDataExport

        Private ReadOnly _file As FileInfo
        Private ReadOnly _source As ObjectAdapter
        Private _package As IPackageAdapter

        ''' <summary>An export file to read.</summary>
        Public Sub New(fileName As String)
            If fileName Is Nothing Then Throw New ArgumentNullException(NameOf(fileName))
            _file = New FileInfo(fileName)
        End Sub

        ''' <summary>The export of an object read from its package, to write.</summary>
        Friend Sub New(fileName As String, source As ObjectAdapter)
            Me.New(fileName)
            _source = source
        End Sub

        ''' <summary>The exported object, read from the file.</summary>
        Friend ReadOnly Property [Object] As ObjectAdapter

        Public ReadOnly Property ObjectClassName As String
            Get
                Return [Object].ExportObject.ClassName
            End Get
        End Property

        Public ReadOnly Property Profile As IPackageProfile
            Get
                Return _package.Profile
            End Get
        End Property

        Public ReadOnly Property PackageVersion As UShort
            Get
                Return Profile.Id.FileVersion
            End Get
        End Property

        Public ReadOnly Property LicenseeVersion As UShort
            Get
                Return Profile.Id.LicenseeVersion
            End Get
        End Property

        Public ReadOnly Property Platform As Platforms
            Get
                Return Profile.Id.Platform
            End Get
        End Property

        ''' <summary>The name table of the object's package.</summary>
        Public ReadOnly Property NameEntries As IEnumerable(Of NameEntryExport)
            Get
                Return _package.Names.Names.Select(Function(x, i) New NameEntryExport(i, x)).ToArray()
            End Get
        End Property

        ''' <summary>The exports and imports of the object's package, by object index.</summary>
        Public ReadOnly Property ObjectReferences As IEnumerable(Of ObjectReferenceEntryExport)
            Get
                Return _package.ObjectExports.Select(Function(x, i) New ObjectReferenceEntryExport(i + 1, x.ObjectId.ToString(), x.ClassName)).
                    Concat(_package.ObjectImports.Select(Function(x, i) New ObjectReferenceEntryExport(-i - 1, x.Name, x.TypeName))).ToArray()
            End Get
        End Property

        Public Sub Read()
            Dim index, platform As Integer
            Using reader As New BinaryReader(_file.OpenRead())
                If reader.BaseStream.Length < 8 Then Throw New InvalidDataException($"{_file.Name} is too short for an object export.")
                reader.BaseStream.Position = reader.BaseStream.Length - 8
                index = reader.ReadInt32()
                platform = reader.ReadInt32()
            End Using
            Dim package = UPKPackage.GetPackage(_file, Nothing)
            package.ReadHeader(CType(platform, Platforms), CompressionFlag.None)
            _package = New PackageAdapter(package, ObjectDescriptors, Nothing)
            If index < 0 OrElse index >= _package.ObjectExports.Count Then Throw New InvalidDataException($"{_file.Name} has no export {index}.")
            _Object = DirectCast(_package.GetObject(_package.ObjectExports(index)), ObjectAdapter)
        End Sub

        Public Sub Write()
            If _source Is Nothing Then Throw New InvalidOperationException("Only an export made by an object is written.")
            _source.Package.Updater.WriteObject(_file, _source.ExportObject)
            Using stream As New FileStream(_file.FullName, FileMode.Append), writer As New BinaryWriter(stream)
                writer.Write(_source.ExportObject.Index)
                writer.Write(CInt(_source.Package.Profile.Platform))
            End Using
        End Sub

    End Class
End Namespace
