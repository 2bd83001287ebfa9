' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects
    Partial Public Interface IObjectAdapter
        ''' <summary>The export of the object's data as read from its package, which its Write writes to fileName.</summary>
        Function GetBinaryDataExport(fileName As String) As ObjectBinaryDataExport
        ''' <summary>Takes the object of a read export as the data to import; gives both objects' properties.</summary>
        Function LoadBinaryDataExport(file As ObjectBinaryDataExport) As LoadObjectImportResult
        ''' <summary>Leaves out properties of the data being imported (of the object when there is none).</summary>
        Sub RemoveProperties(names As String())
        ''' <summary>The name indexes, of the export's tables, that the data being imported holds.</summary>
        Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
        ''' <summary>The object indexes (not 0), of the export's tables, that the data being imported holds.</summary>
        Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
        ''' <summary>
        ''' Makes the object's data the data being imported, its name and object indexes remapped,
        ''' then adds the object's properties that are kept. Gives what went wrong: key Error for an
        ''' index outside this package's tables, Warning for a property kept and imported.
        ''' </summary>
        Function FinalizeObjectImport(preservedProperties As FObjectPropertyAdapterBase(), importedPropertiesSize As Long, remapper As IReferenceRemapper, profile As IPackageProfile) As IEnumerable(Of KeyValuePair(Of String, String))
    End Interface

    ''' <summary>
    ''' The properties of an object and of the data to import into it, with the import properties
    ''' that are left out at first and those that cannot be.
    ''' </summary>
    Public Class LoadObjectImportResult

        Public Sub New(originalProperties As IEnumerable(Of FObjectPropertyAdapterBase), importProperties As IEnumerable(Of FObjectPropertyAdapterBase), defaultExclusions As String(), mandatoryImports As String(), importedPropertiesSize As Long)
            Me.OriginalProperties = originalProperties
            Me.ImportProperties = importProperties
            Me.DefaultExclusions = defaultExclusions
            Me.MandatoryImports = mandatoryImports
            Me.ImportedPropertiesSize = importedPropertiesSize
        End Sub

        Public ReadOnly Property OriginalProperties As IEnumerable(Of FObjectPropertyAdapterBase)
        Public ReadOnly Property ImportProperties As IEnumerable(Of FObjectPropertyAdapterBase)
        Public ReadOnly Property DefaultExclusions As String()
        Public ReadOnly Property MandatoryImports As String()
        ''' <summary>The size of the import properties as written.</summary>
        Public ReadOnly Property ImportedPropertiesSize As Long
    End Class

    Partial Friend Class ObjectAdapter

        Private _import As ObjectAdapter

        Public Function GetBinaryDataExport(fileName As String) As ObjectBinaryDataExport Implements IObjectAdapter.GetBinaryDataExport
            Return New ObjectBinaryDataExport(fileName, Me)
        End Function

        Public Function LoadBinaryDataExport(file As ObjectBinaryDataExport) As LoadObjectImportResult Implements IObjectAdapter.LoadBinaryDataExport
            If file?.Object Is Nothing Then Throw New InvalidOperationException("The export is not read.")
            _import = file.Object
            Dim importProperties = _import.Properties.Values.ToArray()
            Return New LoadObjectImportResult(If(Properties?.Values, {}).ToArray(), importProperties, {},
                                              importProperties.Select(Function(x) x.Name).Intersect(_import.DataPropertyNames, StringComparer.OrdinalIgnoreCase).ToArray(),
                                              FObjectPropertyAdapterBase.ToBytes(AddressOf _import.Properties.Write).Length)
        End Function

        Public Sub RemoveProperties(names As String()) Implements IObjectAdapter.RemoveProperties
            Dim target = If(_import, Me)
            target.Properties.Remove(names)
        End Sub

        Public Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex) Implements IObjectAdapter.GetNameIndices
            Return ReadImport(_import.Package.CreateObjectAdapter(_import.ExportObject), New NullReferenceRemapper(), profile).NameIndexes.Select(Function(x) New UNameIndex With {.NameIndex = x}).ToArray()
        End Function

        Public Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference) Implements IObjectAdapter.GetObjectReferences
            Return ReadImport(_import.Package.CreateObjectAdapter(_import.ExportObject), New NullReferenceRemapper(), profile).ObjectIndexes.Select(Function(x) New UObjectReference(x)).ToArray()
        End Function

        Public Function FinalizeObjectImport(preservedProperties As FObjectPropertyAdapterBase(), importedPropertiesSize As Long, remapper As IReferenceRemapper, profile As IPackageProfile) As IEnumerable(Of KeyValuePair(Of String, String)) Implements IObjectAdapter.FinalizeObjectImport
            If preservedProperties Is Nothing Then Throw New ArgumentNullException(NameOf(preservedProperties))
            Dim reader = ReadImport(Me, remapper, Package.Profile)
            IsReplaced = True
            Dim result = reader.NameIndexes.Select(AddressOf remapper.RemapName).Distinct().Where(Function(x) Not Package.Names.HasIndex(x)).
                Select(Function(x) New KeyValuePair(Of String, String)("Error", $"Name index {x} is not in the name table.")).
                Concat(reader.ObjectIndexes.Select(AddressOf remapper.RemapObject).Distinct().Where(Function(x) Package.GetObjectReferenceString(x) Is Nothing).
                Select(Function(x) New KeyValuePair(Of String, String)("Error", $"Object index {x} is not in the import or export table."))).
                Concat(preservedProperties.Where(Function(x) Properties.Values.Any(Function(y) y.Name = x.Name)).
                Select(Function(x) New KeyValuePair(Of String, String)("Warning", $"{x.Name} is kept and imported: the object has it twice."))).ToList()
            Properties.Add(preservedProperties)
            _import = Nothing
            Return result
        End Function

        ''' <summary>The properties that the class's own data depends on, which an import must bring.</summary>
        Friend Overridable ReadOnly Property DataPropertyNames As String()
            Get
                Return {}
            End Get
        End Property

        ''' <summary>Reads the data being imported into target, through a remapping reader over target's names.</summary>
        Private Function ReadImport(target As IObjectAdapter, remapper As IReferenceRemapper, profile As IPackageProfile) As RemappingReader
            If _import Is Nothing Then Throw New InvalidOperationException($"{Id}: no data is being imported.")
            Dim adapter = DirectCast(target, ObjectAdapter)
            Dim data = _import.GetData()
            Using reader As New RemappingReader(New MemoryStream(data), adapter.Package.Names.Names, remapper)
                adapter.ClearData()
                adapter.Read(reader, profile, data.Length)
                Return reader
            End Using
        End Function

    End Class
End Namespace

Namespace Adapters.Objects.Textures
    Partial Friend Class Texture2DAdapter

        ''' <summary>The mips' layout follows the pixel format.</summary>
        Friend Overrides ReadOnly Property DataPropertyNames As String()
            Get
                Return {"Format"}
            End Get
        End Property
    End Class
End Namespace
