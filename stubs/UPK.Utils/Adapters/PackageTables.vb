' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.Linq
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.Packages

Namespace Adapters
    Partial Public Interface IPackageAdapter
        ReadOnly Property NameManager As INameManager
        ReadOnly Property ObjectExportManager As IObjectExportManager
        ''' <summary>An import entry of the package's tables, not in the import table yet.</summary>
        Function CreateObjectImportEntry(value As FObjectImport) As IObjectImportAdapter
        ''' <summary>Puts an entry made by CreateObjectImportEntry at the end of the import table.</summary>
        Sub AddObjectImportEntry(entry As IObjectImportAdapter)
        Sub RemoveObjectImportEntry(index As Integer)
        ''' <summary>An export entry of the package's tables, not in the export table yet.</summary>
        Function CreateObjectExportEntry(value As FObjectExport) As IObjectExportAdapter
        ''' <summary>The adapter of the export's class, not read yet.</summary>
        Function CreateObjectAdapter(export As IObjectExportAdapter) As IObjectAdapter
        ''' <summary>Makes GetObject give the adapter for its export (a new object).</summary>
        Sub AddObject(value As IObjectAdapter)
        Sub RemoveObject(value As IObjectAdapter)
        ''' <summary>A reader over the package file at offset, for an object's data.</summary>
        Function CreateReader(offset As Long) As PackageReader
    End Interface

    ''' <summary>
    ''' Adds the names that objects copied from another package need.
    ''' </summary>
    Public Interface INameManager
        ''' <summary>The index of the name in the name table (compared without case); a missing name is added at its end.</summary>
        Function AddName(name As String) As Integer
    End Interface

    ''' <summary>
    ''' Changes the export table. A new export is added at its end and removed again; an existing
    ''' one is only marked as deleted, so object indexes do not move.
    ''' </summary>
    Public Interface IObjectExportManager
        Sub AddExport(export As IObjectExportAdapter)
        Sub RemoveExport(export As IObjectExportAdapter)
        ''' <summary>The name must be in the name table.</summary>
        Sub RenameExport(export As IObjectExportAdapter, name As UNameIndex)
        Sub DeleteExport(export As IObjectExportAdapter)
        Sub RestoreExport(export As IObjectExportAdapter)
    End Interface

    Partial Public Class PackageAdapter
        Implements INameManager, IObjectExportManager

        Public ReadOnly Property NameManager As INameManager Implements IPackageAdapter.NameManager
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ObjectExportManager As IObjectExportManager Implements IPackageAdapter.ObjectExportManager
            Get
                Return Me
            End Get
        End Property

        Public Function CreateObjectImportEntry(value As FObjectImport) As IObjectImportAdapter Implements IPackageAdapter.CreateObjectImportEntry
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            Return New ObjectImport(_package, FObjectImport.Create(Profile, value.PackageName, value.TypeName, value.Name, value.Owner, Names))
        End Function

        Public Sub AddObjectImportEntry(entry As IObjectImportAdapter) Implements IPackageAdapter.AddObjectImportEntry
            _package.AddImport(GetEntry(Of ObjectImport)(entry))
        End Sub

        Public Sub RemoveObjectImportEntry(index As Integer) Implements IPackageAdapter.RemoveObjectImportEntry
            _package.RemoveImport(index)
        End Sub

        Public Function CreateObjectExportEntry(value As FObjectExport) As IObjectExportAdapter Implements IPackageAdapter.CreateObjectExportEntry
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            If Not Names.HasIndex(value.ObjectName.NameIndex) Then Throw New ArgumentOutOfRangeException(NameOf(value), $"Name index {value.ObjectName.NameIndex} is outside the name table.")
            Dim entry As New ObjectExport(_package, value) With {.Index = ObjectExports.Count}
            _package.Resolve(entry)
            Return entry
        End Function

        Public Sub AddObject(value As IObjectAdapter) Implements IPackageAdapter.AddObject
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            _objects(value.ExportObject) = value
        End Sub

        Public Sub RemoveObject(value As IObjectAdapter) Implements IPackageAdapter.RemoveObject
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            _objects.Remove(value.ExportObject)
        End Sub

        Public Function CreateReader(offset As Long) As PackageReader Implements IPackageAdapter.CreateReader
            Return _package.CreateDataReader(offset)
        End Function

        Public Function AddName(name As String) As Integer Implements INameManager.AddName
            If String.IsNullOrEmpty(name) Then Throw New ArgumentException("A name is needed.", NameOf(name))
            Dim index = Names.Names.ToList().FindIndex(Function(x) String.Equals(x, name, StringComparison.OrdinalIgnoreCase))
            Return If(index >= 0, index, _package.AddName(name))
        End Function

        Public Sub AddExport(export As IObjectExportAdapter) Implements IObjectExportManager.AddExport
            _package.AddExport(GetEntry(Of ObjectExport)(export))
        End Sub

        Public Sub RemoveExport(export As IObjectExportAdapter) Implements IObjectExportManager.RemoveExport
            _package.RemoveExport(GetEntry(Of ObjectExport)(export))
        End Sub

        Public Sub RenameExport(export As IObjectExportAdapter, name As UNameIndex) Implements IObjectExportManager.RenameExport
            If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
            If Not Names.HasIndex(name.NameIndex) Then Throw New ArgumentOutOfRangeException(NameOf(name), $"Name index {name.NameIndex} is outside the name table.")
            GetEntry(Of ObjectExport)(export).Value.ObjectName = FObjectImport.Copy(name)
            _package.ResolveExports()
        End Sub

        Public Sub DeleteExport(export As IObjectExportAdapter) Implements IObjectExportManager.DeleteExport
            GetEntry(Of ObjectExport)(export).IsDeleted = True
        End Sub

        Public Sub RestoreExport(export As IObjectExportAdapter) Implements IObjectExportManager.RestoreExport
            GetEntry(Of ObjectExport)(export).IsDeleted = False
        End Sub

        ''' <summary>The entry as the stand-in made it; an entry of another implementation throws.</summary>
        Private Shared Function GetEntry(Of T As Class)(entry As Object) As T
            If entry Is Nothing Then Throw New ArgumentNullException(NameOf(entry))
            Dim result = TryCast(entry, T)
            If result Is Nothing Then Throw New ArgumentException("The entry is not one of this package's.", NameOf(entry))
            Return result
        End Function

    End Class
End Namespace

Namespace Packages
    Partial Public Class UPKPackage

        ''' <summary>Adds a name without flags at the end of the name table; gives its index.</summary>
        Friend Function AddName(name As String) As Integer
            _names.Add(name)
            NameFlags.Add(0UL)
            Return _names.Count - 1
        End Function

        Friend Sub AddImport(entry As ObjectImport)
            _imports.Add(entry)
        End Sub

        Friend Sub RemoveImport(index As Integer)
            _imports.RemoveAt(index)
        End Sub

        Friend Sub AddExport(entry As ObjectExport)
            entry.Index = _exports.Count
            _exports.Add(entry)
            ResolveExports()
        End Sub

        ''' <summary>The later exports move down one place.</summary>
        Friend Sub RemoveExport(entry As ObjectExport)
            If Not _exports.Remove(entry) Then Throw New ArgumentException("The export is not in the export table.", NameOf(entry))
            For i = 0 To _exports.Count - 1
                _exports(i).Index = i
            Next
            ResolveExports()
        End Sub

    End Class
End Namespace
