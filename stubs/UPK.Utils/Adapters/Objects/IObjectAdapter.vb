' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports UPK.Utils.Adapters.Objects.Properties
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
        ''' <summary>The object's properties; Nothing before Read.</summary>
        ReadOnly Property Properties As ObjectPropertyCollection
        ''' <summary>The bytes of the object's data after its properties (its class's own data and the extra data).</summary>
        ReadOnly Property SerializedDataSize As Long
        ''' <summary>Reads the object from a reader at the start of its serialized data.</summary>
        Sub Read(reader As PackageReader, profile As IPackageProfile)
        ''' <summary>
        ''' Writes the object's data as it is now: its properties with their edits, then the rest as
        ''' it was read.
        ''' </summary>
        Sub Write(writer As BinaryWriter)
        ''' <summary>The extra data, scanned four bytes at a time for what each word could be.</summary>
        Function GetScannedExtraData() As IEnumerable(Of IScannedExtraData)
    End Interface

    ''' <summary>
    ''' Four bytes of an object's extra data and what they could be.
    ''' </summary>
    Public Interface IScannedExtraData
        ''' <summary>The offset in the object's data.</summary>
        ReadOnly Property Offset As Long
        ReadOnly Property ValueHex As String
        ReadOnly Property IntValue As Integer
        ReadOnly Property FloatValue As Single
        ''' <summary>The object the word names as an object index (not 0); else Nothing.</summary>
        ReadOnly Property ObjectReference As String
        ''' <summary>The name the word and the next one give as a name index and number; else Nothing.</summary>
        ReadOnly Property Name As String
    End Interface
End Namespace
