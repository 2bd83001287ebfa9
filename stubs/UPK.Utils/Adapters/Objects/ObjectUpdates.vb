' Stands in for the maker's UPK.Utils library.
Imports System.IO
Imports System.Linq
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.GamePatches
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects
    Partial Public Interface IObjectAdapter
        ''' <summary>True for the object of an export added to the package: its data is not in the package file.</summary>
        Property IsNew As Boolean
        ''' <summary>Set by the program when it saves the object; nothing reads it: the package's save writes the objects given to its UpdateObjects.</summary>
        Property MarkedAsUpdated As Boolean
        ''' <summary>The size of the object's data as Write gives it.</summary>
        Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        ''' <summary>The object's place in the export table, its export entry and its data, for a game patch.</summary>
        Function GetPackagePatchEntry() As ObjectUpdate
        ''' <summary>
        ''' Makes the object's data (and name) those of a patch entry, its name and object indexes
        ''' remapped; each name index must then be one of nameProvider's.
        ''' </summary>
        Sub LoadObjectUpdate(update As ObjectUpdate, nameProvider As INameProvider, remapper As IReferenceRemapper)
        ''' <summary>Makes sure the whole data is read; the stand-in reads it all in Read.</summary>
        Sub LoadAllData()
        ''' <summary>Forgets the data read, so Read can read it again.</summary>
        Sub ClearData()
    End Interface

    Partial Friend Class ObjectAdapter

        Public Property IsNew As Boolean Implements IObjectAdapter.IsNew
        Public Property MarkedAsUpdated As Boolean Implements IObjectAdapter.MarkedAsUpdated
        ''' <summary>Where the class data starts in the object's data, as read: the net index and properties come before.</summary>
        Friend Property ClassDataOffset As Long
        ''' <summary>True when the data was not read from the package file (a patch's); a save writes it whole.</summary>
        Friend Property IsReplaced As Boolean

        Public Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long Implements IObjectAdapter.GetCalculatedLocalDataSize
            Return GetData().Length
        End Function

        Public Function GetPackagePatchEntry() As ObjectUpdate Implements IObjectAdapter.GetPackagePatchEntry
            Return New ObjectUpdate(ExportObject.Index, ExportObject.Value, GetData())
        End Function

        Public Sub LoadObjectUpdate(update As ObjectUpdate, nameProvider As INameProvider, remapper As IReferenceRemapper) Implements IObjectAdapter.LoadObjectUpdate
            If update Is Nothing Then Throw New ArgumentNullException(NameOf(update))
            If nameProvider Is Nothing Then Throw New ArgumentNullException(NameOf(nameProvider))

            Using reader As New RemappingReader(New MemoryStream(update.Data), Package.Names.Names, remapper)
                ClearData()
                Read(reader, Package.Profile, update.Data.Length)
                IsReplaced = True
                Dim missing = reader.NameIndexes.Select(AddressOf remapper.RemapName).FirstOrDefault(Function(x) Not nameProvider.HasIndex(x))
                If missing <> 0 Then Throw New InvalidDataException($"{Id}: the update uses name index {missing}, which the package does not have.")
            End Using
            Dim name = update.Export.ObjectName
            If name.NameIndex <> ExportObject.ObjectName.NameIndex.NameIndex OrElse name.Suffix <> ExportObject.ObjectName.NameIndex.Suffix Then
                Package.ObjectExportManager.RenameExport(ExportObject, name)
            End If
        End Sub

        Public Sub LoadAllData() Implements IObjectAdapter.LoadAllData
            If Not IsRead Then Throw New InvalidOperationException($"{Id} is not read.")
        End Sub

        Public Sub ClearData() Implements IObjectAdapter.ClearData
            IsRead = False
            IsReplaced = False
            _Properties = Nothing
            _classData = Nothing
            _ExtraDataSize = 0
        End Sub

        ''' <summary>True when Write writes other class data than was read (a mesh's edited materials).</summary>
        Friend Function IsClassDataChanged(data As Byte()) As Boolean
            Return Not data.Skip(data.Length - _classData.Length).SequenceEqual(_classData)
        End Function

        ''' <summary>The object's data as Write gives it.</summary>
        Friend Function GetData() As Byte()
            Return Adapters.Objects.Properties.FObjectPropertyAdapterBase.ToBytes(AddressOf Write)
        End Function

    End Class
End Namespace
