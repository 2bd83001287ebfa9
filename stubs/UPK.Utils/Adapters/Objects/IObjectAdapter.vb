' Stands in for the maker's UPK.Utils library.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects
    ''' <summary>
    ''' An object of a package, read from its export's serialized data.
    ''' </summary>
    Public Interface IObjectAdapter
        ReadOnly Property ExportObject As IObjectExportAdapter
        ''' <summary>The export's object id.</summary>
        ReadOnly Property ObjectId As ObjectId
        ''' <summary>The export's path name.</summary>
        ReadOnly Property Id As String
        ''' <summary>The bytes of the object's data left after what Read understood; 0 before Read.</summary>
        ReadOnly Property ExtraDataSize As Long
        ''' <summary>Reads the object from a reader at the start of its serialized data.</summary>
        Sub Read(reader As PackageReader, profile As IPackageProfile)
    End Interface
End Namespace
