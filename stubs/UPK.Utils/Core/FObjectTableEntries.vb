' Stands in for the maker's UPK.Utils library.
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties.FObjectPropertyAdapterBase
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Core
    ''' <summary>
    ''' An entry of a package's import table as it is stored: NameRef class package, NameRef class
    ''' name, Int32 outer (the owner), NameRef object name.
    ''' </summary>
    Public NotInheritable Class FObjectImport

        Friend Sub New(packageName As UNameIndex, typeName As UNameIndex, owner As UObjectReference, name As UNameIndex)
            Me.PackageName = Copy(packageName)
            Me.TypeName = Copy(typeName)
            Me.Owner = If(owner, New UObjectReference(0))
            Me.Name = Copy(name)
        End Sub

        Public ReadOnly Property PackageName As UNameIndex
        Public ReadOnly Property TypeName As UNameIndex
        Public ReadOnly Property Owner As UObjectReference
        Public ReadOnly Property Name As UNameIndex

        ''' <summary>A new entry with copies of the names; names, when given, must hold each name index.</summary>
        Public Shared Function Create(profile As IPackageProfile, packageName As UNameIndex, typeName As UNameIndex, name As UNameIndex, owner As UObjectReference, names As INameProvider) As FObjectImport
            If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))
            For Each value In {packageName, typeName, name}
                If value Is Nothing Then Throw New ArgumentNullException(NameOf(name))
                If names IsNot Nothing AndAlso Not names.HasIndex(value.NameIndex) Then Throw New ArgumentOutOfRangeException(NameOf(name), $"Name index {value.NameIndex} is outside the name table.")
            Next
            Return New FObjectImport(packageName, typeName, owner, name)
        End Function

        ''' <summary>The size of the entry in the import table: three names and the owner.</summary>
        Public Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return 3 * 8 + 4
        End Function

        Friend Shared Function Read(reader As PackageReader) As FObjectImport
            Dim packageName = reader.ReadNameIndex()
            Dim typeName = reader.ReadNameIndex()
            Dim owner As New UObjectReference(reader.ReadInt32())
            Return New FObjectImport(packageName, typeName, owner, reader.ReadNameIndex())
        End Function

        Friend Sub Write(writer As BinaryWriter)
            WriteName(writer, PackageName)
            WriteName(writer, TypeName)
            writer.Write(Owner.Index)
            WriteName(writer, Name)
        End Sub

        Friend Shared Function Copy(value As UNameIndex) As UNameIndex
            Return New UNameIndex With {.NameIndex = value.NameIndex, .Suffix = value.Suffix}
        End Function

    End Class

    ''' <summary>
    ''' An entry of a package's export table as it is stored: class, super, outer,
    ''' object name, archetype, object flags, serial size and offset, export flags, net objects,
    ''' GUID, package flags.
    ''' </summary>
    Public NotInheritable Class FObjectExport

        Private Sub New()
        End Sub

        Public Property ClassIndex As Integer
        Public Property SuperIndex As Integer
        Public Property OuterIndex As Integer
        Public Property ObjectName As UNameIndex
        Public Property ArchetypeIndex As Integer
        Public Property ObjectFlags As ULong
        Public Property SerialSize As Integer
        Public Property SerialOffset As Integer
        Public Property ExportFlags As Integer
        Public Property NetObjects As Integer()
        Public Property Guid As Byte()
        Public Property PackageFlags As UInteger

        ''' <summary>
        ''' A copy for a new export of package, without data: the same class and outer, its name
        ''' with the first suffix that no export of that name and outer has yet.
        ''' </summary>
        Public Function Clone(package As IPackageAdapter) As FObjectExport
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            Dim result = DirectCast(MemberwiseClone(), FObjectExport)
            Dim taken = package.ObjectExports.Select(Function(x) x.Value).
                Where(Function(x) x.OuterIndex = OuterIndex AndAlso x.ObjectName.NameIndex = ObjectName.NameIndex).
                Select(Function(x) x.ObjectName.Suffix).ToList()
            result.ObjectName = New UNameIndex With {.NameIndex = ObjectName.NameIndex, .Suffix = Enumerable.Range(1, taken.Count + 1).First(Function(x) Not taken.Contains(x))}
            result.SerialSize = 0
            result.SerialOffset = 0
            result.NetObjects = CType(NetObjects.Clone(), Integer())
            result.Guid = New Byte(15) {}
            Return result
        End Function

        ''' <summary>A copy with the data at another place.</summary>
        Friend Function WithSerialData(offset As Integer, size As Integer) As FObjectExport
            Dim result = DirectCast(MemberwiseClone(), FObjectExport)
            result.SerialOffset = offset
            result.SerialSize = size
            Return result
        End Function

        Friend Shared Function Read(reader As PackageReader) As FObjectExport
            Dim result As New FObjectExport With {
                .ClassIndex = reader.ReadInt32(),
                .SuperIndex = reader.ReadInt32(),
                .OuterIndex = reader.ReadInt32(),
                .ObjectName = reader.ReadNameIndex(),
                .ArchetypeIndex = reader.ReadInt32(),
                .ObjectFlags = reader.ReadUInt64(),
                .SerialSize = reader.ReadInt32(),
                .SerialOffset = reader.ReadInt32(),
                .ExportFlags = reader.ReadInt32()
            }
            Dim netObjectCount = reader.ReadInt32()
            If netObjectCount < 0 OrElse netObjectCount > (reader.BaseStream.Length - reader.BaseStream.Position) \ 4 Then Throw New InvalidDataException($"An export has {netObjectCount} net objects.")
            result.NetObjects = Enumerable.Range(0, netObjectCount).Select(Function(x) reader.ReadInt32()).ToArray()
            result.Guid = reader.ReadBytes(16)
            result.PackageFlags = reader.ReadUInt32()
            Return result
        End Function

        Friend Sub Write(writer As BinaryWriter)
            For Each value In {ClassIndex, SuperIndex, OuterIndex}
                writer.Write(value)
            Next
            WriteName(writer, ObjectName)
            writer.Write(ArchetypeIndex)
            writer.Write(ObjectFlags)
            For Each value In {SerialSize, SerialOffset, ExportFlags, NetObjects.Length}.Concat(NetObjects)
                writer.Write(value)
            Next
            writer.Write(Guid)
            writer.Write(PackageFlags)
        End Sub

    End Class
End Namespace
